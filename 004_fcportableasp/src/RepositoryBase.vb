Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Data.Entity.Core
Imports System.Data.Entity.Core.Metadata.Edm
Imports System.Data.Entity.Core.Objects
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.Validation
Imports System.Diagnostics.CodeAnalysis
Imports System.Linq
Imports System.Text
Imports System.Linq.Expressions

''' <summary>
''' リポジトリベースクラス
''' </summary>
''' <typeparam name="TContext">DbContext派生クラス</typeparam>
''' <typeparam name="TEntity">エンティティクラス</typeparam>
Public MustInherit Class RepositoryBase(Of TContext As DbContext, TEntity As Class)
    Implements IDisposable
    ''' <summary>DbContextを遅延生成するLazyオブジェクト</summary>
    Private ReadOnly contextLazy_ As Lazy(Of TContext)
    ''' <summary>DbContextの生成済み判定フラグ</summary>
    Private contextCreated_ As Boolean
    ''' <summary>DbSetへの参照</summary>
    Private backingEntities_ As IDbSet(Of TEntity)
    ''' <summary>リポジトリの生成時刻</summary>
    Private ReadOnly repositoryCreatedDateTime_ As DateTime
    ''' <summary>Disposeの実行判定フラグ</summary>
    Private disposed_ As Boolean
   
    ''' <summary>
    ''' コンストラクタ(1)
    ''' </summary>
    ''' <param name="contextFactory">DbContext生成デリゲート</param>
    Protected Sub New(ByVal contextFactory As Func(Of TContext), ByVal concurrencyPropertyName As String)

        ' リポジトリの生成時刻を記録する
        Me.repositoryCreatedDateTime_ = DateTime.Now

        ' 遅延生成対象のLazyオブジェクトを生成する
        Me.contextLazy_ = New Lazy(Of TContext)(contextFactory, Threading.LazyThreadSafetyMode.ExecutionAndPublication)

        ' 楽観的同時実行制御をサポートするリポジトリの場合
        If Not String.IsNullOrEmpty(concurrencyPropertyName) Then
            ' エンティティタイプを取得する
            Dim type = Me.GetEntityType()
            ' 競合チェック対象となる同時実行制御用プロパティを取得する
            Dim concurrencyProp = type.Properties.Single(Function(p) p.Name = concurrencyPropertyName)
            ' 同時実行制御用プロパティの ConcurrencyMode 設定値を確認する
            Dim facet = concurrencyProp.TypeUsage.Facets.SingleOrDefault(Function(f) f.Name = "ConcurrencyMode")
            ' GetEntityType reads Context here, so the DbContext is created and OnContextCreated
            ' runs while the base constructor executes, before any derived constructor body.
            ' Single throws when the named property is absent. A missing facet or any mode other
            ' than Fixed raises the exception below, so a misconfigured concurrency property stops
            ' construction.
            If facet Is Nothing OrElse CType(facet.Value, ConcurrencyMode) <> ConcurrencyMode.Fixed Then
                Throw New Exception("同時実行制御を正しく動作させるために、[" & concurrencyPropertyName & "] プロパティの ConcurrencyMode を Fixed に設定してください。")
            End If
        End If
    End Sub
    ''' <summary>
    ''' DbContext
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>データベースアクセスにC#以外を使用したい場合（EntityFrameworkを使ったLinq構文が使用できないなど）Repositoryにコードを挿入していく用</remarks>
    Public Overridable ReadOnly Property Context() As TContext
        Get
            ' Only the first read does the setup. It creates the context through the Lazy factory,
            ' flags it for Dispose, caches the DbSet and calls the hook. Later reads return the
            ' cached value directly.
            If Me.contextLazy_.IsValueCreated Then Return Me.contextLazy_.Value
            Dim contextVal = Me.contextLazy_.Value
            Me.contextCreated_ = True
            ' Filling Entities here lets the Entities getter rely on a single Context read to
            ' populate its field.
            Me.Entities = contextVal.[Set](Of TEntity)()
            Me.OnContextCreated()
            Return contextVal
        End Get
    End Property
    ''' <summary>
    ''' DbSet
    ''' </summary>
    Public Overridable Property Entities() As IDbSet(Of TEntity)
        Get
            ' Reading Context creates the context and stores the DbSet as a side effect; the dummy
            ' value itself is discarded.
            If Me.backingEntities_ Is Nothing Then
                Dim dummy = Me.Context
            End If
            Return Me.backingEntities_
        End Get
        Protected Set
            Me.backingEntities_ = Value
        End Set
    End Property
    ''' <summary>
    ''' リポジトリの生成時刻
    ''' </summary>
    Public Overridable ReadOnly Property RepositoryCreatedDateTime() As DateTime
        Get
            Return Me.repositoryCreatedDateTime_
        End Get
    End Property
    ''' <summary>
    ''' エンティティタイプを取得します。
    ''' </summary>
    ''' <returns></returns>
    Public Function GetEntityType() As EntityType
        ' Looks up the conceptual-model entity whose name equals the CLR type name. Single throws
        ' if none matches, or if two model types share the name in different namespaces.
        Dim objectContext As ObjectContext = CType(Me.Context, IObjectContextAdapter).ObjectContext
        Dim items = objectContext.MetadataWorkspace.GetItems(Of EntityType)(DataSpace.CSpace)
        Return items.[Single](Function(item) item.Name = GetType(TEntity).Name)
    End Function
    ''' <summary>
    ''' 検索条件に一致するエンティティを取得します。
    ''' </summary>
    ''' <param name="filter">検索条件を指定するLINQラムダ式</param>
    ''' <returns></returns>
    Public Overridable Function Query(ByVal filter As Expression(Of Func(Of TEntity, Boolean))) As IQueryable(Of TEntity)
        ' The result is a deferred query, so no SQL runs until the caller enumerates it.
        Return Me.Entities.Where(filter)
    End Function

    ''' <summary>
    ''' エンティティを追加します。
    ''' </summary>
    ''' <param name="entity">追加するエンティティ</param>
    <System.ComponentModel.DataObjectMethodAttribute(DataObjectMethodType.Insert, True)>
    Public Sub Insert(ByVal entity As TEntity)
        ' Parameterless-save overloads like this one always save at once. The save flag lets
        ' callers batch several changes into one SaveChanges.
        Me.Insert(entity, True)
    End Sub
    ''' <summary>
    ''' エンティティを追加します。
    ''' </summary>
    ''' <param name="entity">追加するエンティティ</param>
    ''' <param name="save">保存を行う場合に true を指定</param>
    Public Overridable Sub Insert(ByVal entity As TEntity, ByVal save As Boolean)
        ' Add marks the entity Added; the row is inserted only when SaveChanges runs.
        Me.Entities.Add(entity)
        If save Then Me.SaveChanges()
    End Sub

    ''' <summary>
    ''' The child goes into the parent's navigation collection and is also added to its own set, so
    ''' it is tracked as Added even when the collection alone would not register it.
    ''' </summary>
    Public Overridable Sub AddChild(Of TChild As Class)(ByVal children As ICollection(Of TChild), ByVal child As TChild, ByVal save As Boolean)
        children.Add(child)
        Me.Context.[Set](Of TChild)().Add(child)
        If save Then
            Me.SaveChanges()
        End If
    End Sub
    ''' <summary>
    ''' エンティティを更新します。
    ''' </summary>
    ''' <param name="entity">更新するエンティティ</param>
    <System.ComponentModel.DataObjectMethodAttribute(DataObjectMethodType.Update, True)>
    Public Sub Update(ByVal entity As TEntity)
        Me.Update(entity, True)
    End Sub
    ''' <summary>
    ''' エンティティを更新します。
    ''' </summary>
    ''' <param name="entity">更新するエンティティ</param>
    ''' <param name="original_entity">更新前状態のエンティティコピー</param>
    <System.ComponentModel.DataObjectMethodAttribute(DataObjectMethodType.Update, True)>
    Public Sub Update(ByVal entity As TEntity, ByVal original_entity As TEntity)
        Me.Update(entity, original_entity, True)
    End Sub
    ''' <summary>
    ''' エンティティを更新します。
    ''' </summary>
    ''' <param name="entity">更新するエンティティ</param>
    ''' <param name="save">保存を行う場合に true を指定</param>
    Public Sub Update(ByVal entity As TEntity, ByVal save As Boolean)
        Me.Update(entity, Nothing, save)
    End Sub
    ''' <summary>
    ''' エンティティを更新します。
    ''' </summary>
    ''' <param name="entity">更新するエンティティ</param>
    ''' <param name="original_entity">更新前状態のエンティティコピー</param>
    ''' <param name="save">保存を行う場合に true を指定</param>
    ''' <remarks>
    ''' original_entity は、更新対象のエンティティを事前に取得した後で値をコピーしておくこと。
    ''' 同一キーに対して同じオブジェクトを返す IDbSet の仕様上、 original_entity が entity と同値となり、
    ''' DBの状態が entity に対する更新前の状態ではなくなることにより、競合検出などが動作しなくなる点に注意すること。
    ''' </remarks>
    Public Overridable Sub Update(ByVal entity As TEntity, ByVal original_entity As TEntity, ByVal save As Boolean)
        ' Without an original, every property of entity is marked modified. With an original, that
        ' copy is attached as the baseline and entity's values are copied over it. Then only
        ' properties that differ are updated, and the concurrency check compares against the
        ' original values.
        If original_entity Is Nothing Then
            Dim entry = Me.Context.Entry(Of TEntity)(entity)
            ' 該当オブジェクトを ObjectStateManager に登録する
            ' すでに ObjectStateManager に同一キーエンティティがアタッチ済みの場合 InvalidOperationException がスローされる
            Me.Attach(entity, entry)
            ' Setting Modified after attaching makes SaveChanges write every column of entity.
            entry.State = EntityState.Modified
        Else
            ' The entry belongs to original_entity, not entity; entity itself is never attached in
            ' this branch.
            Dim entry = Me.Context.Entry(Of TEntity)(original_entity)
            ' 該当オブジェクトを ObjectStateManager に登録する
            Me.Attach(original_entity, entry)
            ' ObjectStateManagerに登録された元の値を更新する。
            entry.CurrentValues.SetValues(entity)
        End If
        ' With save False the changes stay pending until a later SaveChanges call on this
        ' repository.
        If save Then
            Me.SaveChanges()

        End If
    End Sub
    ''' <summary>
    ''' エンティティを削除します。
    ''' </summary>
    ''' <param name="entity">削除するエンティティ</param>
    <System.ComponentModel.DataObjectMethodAttribute(DataObjectMethodType.Delete, True)>
    Public Sub Delete(ByVal entity As TEntity)
        Me.Delete(entity, True)
    End Sub
    ''' <summary>
    ''' エンティティを削除します。
    ''' </summary>
    ''' <param name="entity">削除するエンティティ</param>
    ''' <param name="save">保存を行う場合に true を指定</param>
    Public Overridable Sub Delete(ByVal entity As TEntity, ByVal save As Boolean)
        ' Remove needs a tracked entity, so a detached instance is attached first. Attach skips
        ' instances already tracked.
        Me.Attach(entity)
        Me.Entities.Remove(entity)
        If save Then Me.SaveChanges()
    End Sub
    ''' <summary>
    ''' Removing from both the navigation collection and the child set marks the child Deleted
    ''' rather than only breaking the relationship.
    ''' </summary>
    Public Sub RemoveChild(Of TChild As Class)(ByVal children As ICollection(Of TChild), ByVal child As TChild, ByVal save As Boolean)
        children.Remove(child)
        Me.Context.[Set](Of TChild)().Remove(child)
        If save Then
            Me.SaveChanges()
        End If
    End Sub
    Public Sub RemoveChildren(Of TChild As Class)(ByVal children As ICollection(Of TChild), ByVal save As Boolean)
        ' ToArray takes a snapshot because removing from children while enumerating it directly
        ' would invalidate the enumerator.
        For Each child As TChild In children.ToArray()
            children.Remove(child)
            Me.Context.[Set](Of TChild)().Remove(child)
        Next
        If save Then
            Me.SaveChanges()
        End If
    End Sub
    ''' <summary>
    ''' 変更を保存します。
    ''' </summary>
    ''' <returns>変更されたレコード数</returns>
    Public Overridable Function SaveChanges() As Integer
        ' Returns the count of state entries written to the database.
        Try
            Return Me.Context.SaveChanges()
        Catch ex As DbEntityValidationException
            Dim message As New StringBuilder()
            ' Flattens every validation error into one "Property: message" line each, e.g. "Name:
            ' required". The errors are rethrown as a new exception whose inner exception is the
            ' original.
            For Each result As DbEntityValidationResult In ex.EntityValidationErrors
                For Each [error] As DbValidationError In result.ValidationErrors
                    message.AppendFormat("{0}: {1}", [error].PropertyName, [error].ErrorMessage).AppendLine()
                Next
            Next
            Throw New DbEntityValidationException(message.ToString(), ex)
        Catch ex2 As OptimisticConcurrencyException
            ' ObjectContextをリフレッシュする。
            CType(Me.Context, IObjectContextAdapter).ObjectContext.Refresh(RefreshMode.StoreWins, ex2.StateEntries(0).Entity)
            ' Only the first conflicting entity is reloaded with database values before
            ' rethrowing. A retry on that entity therefore starts from the stored state, while the
            ' caller still sees the conflict.
            Throw
        Catch ex3 As DbUpdateConcurrencyException
            ' ObjectContextをリフレッシュする。
            CType(Me.Context, IObjectContextAdapter).ObjectContext.Refresh(RefreshMode.StoreWins, ex3.Entries.First().Entity)
            ' The same refresh-then-rethrow applies to the DbContext-level concurrency exception,
            ' again using only the first entry.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' エンティティをアタッチします。
    ''' </summary>
    ''' <param name="entity">エンティティ</param>
    Public Overridable Sub Attach(ByVal entity As TEntity)
        Me.Attach(entity, Me.Context.Entry(Of TEntity)(entity))
    End Sub
    ''' <summary>
    ''' エンティティをアタッチします。
    ''' </summary>
    ''' <param name="entity">エンティティ</param>
    ''' <param name="entry">DbEntityEntry オブジェクト</param>
    ''' <remarks>
    ''' 既に他の同一キーを持つエンティティがアタッチされている場合に
    ''' InvalidOperationException がスローされることを回避します。
    ''' </remarks>
    Public Overridable Sub Attach(ByVal entity As TEntity, ByVal entry As DbEntityEntry)
        ' Only Detached instances are attached. Already tracked ones keep their current state
        ' (Added, Modified, Deleted), which the Update and Delete paths depend on.
        If entry.State = EntityState.Detached Then
            Me.Entities.Attach(entity)
        End If
    End Sub
    ''' <summary>
    ''' エンティティをデタッチします。
    ''' </summary>
    ''' <param name="entity">エンティティ</param>
    Public Overridable Sub Detach(ByVal entity As TEntity)
        ' Detaching goes through the underlying ObjectContext; the entity stops being tracked and
        ' pending changes to it are not saved.
        Dim objectContext As ObjectContext = CType(Me.Context, IObjectContextAdapter).ObjectContext
        objectContext.Detach(entity)
    End Sub
    ''' <summary>
    ''' 指定したソート式に参照エンティティ名を付加します。
    ''' </summary>
    ''' <param name="sort">ソート式</param>
    ''' <returns>参照エンティティ付きのソート式</returns>
    Protected Shared Function AddQualifierToSortExpression(ByVal sort As String) As String
        ' "it" is the default Entity SQL alias for the queried entity.
        Return RepositoryBase(Of TContext, TEntity).AddQualifierToSortExpression(sort, "it")
    End Function
    ''' <summary>
    ''' 指定したソート式に参照エンティティ名を付加します。
    ''' </summary>
    ''' <param name="sort">ソート式</param>
    ''' <param name="qualifier">参照エンティティ名</param>
    ''' <returns>参照エンティティ付きのソート式</returns>
    Protected Shared Function AddQualifierToSortExpression(ByVal sort As String, ByVal qualifier As String) As String
        ' Null, empty or whitespace-only input is returned unchanged.
        If String.IsNullOrWhiteSpace(sort) Then
            Return sort
        End If
        ' Each comma-separated term is prefixed after trimming leading spaces, e.g. "Name, Date
        ' DESC" becomes "it.Name,it.Date DESC".
        Return String.Join(",", sort.Split(","c).[Select](Function(s) String.Format("{0}.{1}", qualifier, s.TrimStart())).ToArray())
    End Function
    ''' <summary>
    ''' DbContext生成後に実行します。
    ''' </summary>
    ''' <remarks>
    ''' オーバーライド時はベースクラスのメソッドも実行してください。
    ''' </remarks>
    Protected Overridable Sub OnContextCreated()
        ' DbContext生成後に実行する処理を記述します。
    End Sub
    ''' <summary>
    ''' Dispose
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Finalization is suppressed because the disposing path has already run.
        Me.Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Disposeの内部処理です。
    ''' </summary>
    ''' <param name="disposing">Disposeメソッド実行中の場合に true</param>
    Private Sub Dispose(ByVal disposing As Boolean)
        ' Repeated calls return early. The context is disposed only if it was created, so
        ' disposing an unused repository never creates one.
        If Me.disposed_ Then Return
        If disposing Then
            If Me.contextCreated_ Then
                Me.Context.Dispose()
            End If
            Me.disposed_ = True
        End If
    End Sub
    ''' <summary>
    ''' ファイナライザ
    ''' </summary>
    Protected Overrides Sub Finalize()
        ' The finalizer passes False, which only returns early or does nothing; the context is
        ' never touched here.
        Me.Dispose(False)
    End Sub

End Class



Public MustInherit Class SqlAccessProvider
    ''' <summary>
    ''' Set once by the constructor; it decides whether CorrectSql rewrites table names.
    ''' </summary>
    Protected ReadOnly isFilestream As Boolean

    ''' <summary>
    ''' T_バイナリをT_バイナリ_FSにする処理
    ''' </summary>
    ''' <param name="originalSql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CorrectSql(originalSql As String) As String
        Dim directSql As String = originalSql
        ' When FILESTREAM is on, the base table name is suffixed only if followed by whitespace,
        ' ".", "]", ";" or the end. For example "FROM [T_バイナリ]" becomes "[T_バイナリ_FS]", but
        ' "T_バイナリ(" stays. An existing "T_バイナリ_FS" is not suffixed twice, because "_" is not in
        ' that set.
        If isFilestream Then
            ' アクセス対象がFILESTREAMである場合、テーブル名をFS用のテーブル名に置き換える
            ' ただし、[REFERENCES T_バイナリ( のような制約に関わる記述は対象から除く
            directSql = System.Text.RegularExpressions.Regex.Replace(directSql, "(T_バイナリ)(\s|\.|\]|;|$)", "$1_FS$2", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If

        Return directSql
    End Function


    Friend Shared Function TrimTableNameFsSuffix(tableName) As String
        ' Removes one trailing "_FS", e.g. "T_バイナリ_FS" becomes "T_バイナリ"; other names are returned
        ' unchanged.
        Return System.Text.RegularExpressions.Regex.Replace(tableName, "_FS$", "")
    End Function

    Public MustOverride Function execute(ByVal serverName As String, DbName As String, ByVal sqlQuery As String) As String

    Protected Sub New(isFilestream As Boolean)
        Me.isFilestream = isFilestream
    End Sub
    Protected Function SQLcon(ByVal serverName As String, DbName As String) As System.Data.SqlClient.SqlConnection
        Dim con As New System.Data.SqlClient.SqlConnection

        Dim conString As String = ""
        ' Names longer than ten characters that start with the prefix, matched case-insensitively,
        ' use the V5 connection string and the named instance on serverName. An exactly
        ' ten-character name takes the other branch, where the server comes from the configured
        ' string and serverName is not used.
        If (DbName.Length > 10 AndAlso DbName.Substring(0, 10).ToUpper = "VELTATIXV5") Then
            Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(System.Configuration.ConfigurationManager.ConnectionStrings("FCApplicationServicesV5").ConnectionString)
            builder.DataSource = String.Format("{0}\{1}", serverName, "VELTATIXV3")
            builder.InitialCatalog = DbName
            builder.ConnectTimeout = 10
            conString = builder.ConnectionString
        Else
            Dim connectionStringSettings As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings("FCApplicationServices")
            Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(connectionStringSettings.ConnectionString)
            builder.InitialCatalog = DbName
            builder.ConnectTimeout = 10
            conString = builder.ConnectionString
        End If

        con.ConnectionString = conString
        ' The connection is returned open, and the caller must close it.
        con.Open()
        Return con
    End Function

    Public Function readHttpBodyStream(stream As System.IO.Stream) As String
        ' Reads the whole stream as UTF-8 text in one call.
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
        Dim httpBodySr As New System.IO.StreamReader(stream, enc)
        Return httpBodySr.ReadToEnd()
    End Function
End Class

Public Class SqlCreateUpdateDeleteProvider
    Inherits SqlAccessProvider

    Public Sub New(isFilestream As Boolean)
        MyBase.New(isFilestream)
    End Sub

    Public Overrides Function execute(ByVal serverName As String, DbName As String, ByVal sqlQuery As String) As String
        Dim ret As String = 0
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim con As System.Data.SqlClient.SqlConnection = Nothing
        Dim tran As System.Data.SqlClient.SqlTransaction = Nothing


        Try

            con = SQLcon(serverName, DbName)

            ' The statement runs inside one transaction that is committed only after
            ' ExecuteNonQuery succeeds.
            tran = con.BeginTransaction

            cmd.Connection = con
            cmd.Transaction = tran

            cmd.CommandText = CorrectSql(sqlQuery)

            ' ExecuteNonQuery returns the affected row count, which is stored as text in ret.
            ret = cmd.ExecuteNonQuery()

            tran.Commit()
            tran.Dispose()
            cmd.Dispose()

            If con.State <> ConnectionState.Closed Then con.Close()
            con.Dispose()
        Catch ex As Exception
            ' Failures are logged with the SQL text, rolled back and reported as a "NG"
            ' tab-message string instead of being thrown.
            LogWriter.writeErrorLog(cmd.CommandText & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            cmd.Dispose()
            If tran IsNot Nothing Then tran.Rollback()
            If con IsNot Nothing Then con.Close()
            Return "NG" & vbTab & ex.Message & vbCrLf & ex.StackTrace
        End Try

        ' Success returns "OK", a tab and the row count, e.g. "OK" & vbTab & "3".
        Return "OK" & vbTab & ret

    End Function
End Class
