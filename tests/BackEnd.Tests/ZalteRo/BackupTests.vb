Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports Xunit
Imports ZalteRo

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own temporary folder. The
''' fixture's server is shared by the whole class, which is why every test uses its own database
''' name.
''' </summary>
Public Class ZalteRoBackupTests
    Implements IClassFixture(Of SqlServerFixture), IDisposable

    Private ReadOnly sql As SqlServerFixture
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "zaltero-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly reports As New List(Of BackupProgressReport)

    Public Sub New(fixture As SqlServerFixture)
        sql = fixture
        ' The settings are set through the string indexer so that Backup logs in with the
        ' fixture's user and password.
        ZalteRo.My.MySettings.Default("SqlUserId") = sql.UserId
        ZalteRo.My.MySettings.Default("SqlPassword") = sql.Password
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Records each report synchronously and in order. Progress(Of T) would post reports through a
    ''' synchronization context, which could reorder them or deliver them late.
    ''' </summary>
    Private Class Recorder
        Implements IProgress(Of BackupProgressReport)
        Public ReadOnly Reports As New List(Of BackupProgressReport)
        Public Sub Report(value As BackupProgressReport) Implements IProgress(Of BackupProgressReport).Report
            Reports.Add(value)
        End Sub
    End Class

    ''' <summary>
    ''' Reports zero free megabytes for every drive, so the free-space check refuses the backup
    ''' before any file is written.
    ''' </summary>
    Private Class FullDisk
        Inherits FileService
        Public Overrides Function GetDriveAvailableFreeMegabytes(drive As String) As Decimal
            Return 0D
        End Function
    End Class

    ''' <summary>A database with its K_管理情報 row (backup date 2020-01-02 03:04:05).</summary>
    Private Function NewBackup(database As String, fileName As String, recorder As Recorder) As Backup
        ' create:=True creates the database first; the inserted date is what the packed metadata
        ' must carry.
        sql.Execute(database, "CREATE TABLE [K_管理情報] ([更新キー] uniqueidentifier NULL, [前回標準バックアップ日時] datetime NULL); " &
                    "INSERT INTO [K_管理情報] VALUES (NEWID(), '2020-01-02 03:04:05')", create:=True)
        ' BackupDirectory starts with a drive letter, as on Windows; on Linux its free space is that of /.
        Return New Backup(New BackupParameter With {
            .SQLServer = sql.InstanceDataSourceWithPort(), .DatabaseName = database, .BackupDirectory = "C:\Backup",
            .BackupFullPath = Path.Combine(dir, fileName), .EncryptPassword = "pass"}, recorder)
    End Function

    ' Job 1: the backup is zipped with its metadata, encrypted to BackupFullPath, temporary files
    ' go, and the backup date is updated after packing.
    <Fact>
    Public Async Function ExecuteAsyncWritesTheEncryptedBackup() As Task
        Dim recorder As New Recorder()
        Dim backup = NewBackup("ZbFull", "full.bkz", recorder)
        ' One second of slack keeps a stored time, rounded to datetime precision, inside the range
        ' checked at the end.
        Dim started = DateTime.Now.AddSeconds(-1)

        Await backup.ExecuteAsync()

        ' The exact sequence is asserted, so adding or removing a progress step breaks this test.
        Assert.Equal({10, 20, 30, 50, 80, 90, 100}, recorder.Reports.Select(Function(r) r.ProcessedCount.Value))
        ' Only the final file remains, which shows the temporary files were deleted.
        Assert.Equal({"full.bkz"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)))
        Dim data = File.ReadAllBytes(Path.Combine(dir, "full.bkz"))
        ' File layout: bytes 0 to 15 are the salt, bytes 16 to 31 are the IV, and the rest is
        ' ciphertext. The key is 32 bytes, derived from "pass" and the salt. A file of 1,000 bytes
        ' therefore decrypts bytes 32 to 999, which is 968 bytes.
        Using key As New Rfc2898DeriveBytes("pass", data.Take(16).ToArray(), Encryption.Iterations), aes As Aes = Aes.Create()
            aes.Key = key.GetBytes(32)
            aes.IV = data.Skip(16).Take(16).ToArray()
            Using plain As New CryptoStream(New MemoryStream(data, 32, data.Length - 32), aes.CreateDecryptor(), CryptoStreamMode.Read),
                zip As New ZipArchive(plain, ZipArchiveMode.Read)
                ' The entry takes BackupFullPath's file name with a .bak extension: full.bkz
                ' becomes full.bak.
                Dim bak = zip.GetEntry("full.bak")
                Assert.True(bak.Length > 0)
                Using reader As New StreamReader(zip.GetEntry(BackupStorage.MetaInfoFileName).Open())
                    Dim meta = reader.ReadToEnd()
                    Assert.Contains("2020-01-02T03:04:05", meta)
                    Assert.Contains("ZbFull.mdf", meta)
                End Using
            End Using
        End Using
        Assert.InRange(CDate(sql.Scalar("ZbFull", "SELECT [前回標準バックアップ日時] FROM [K_管理情報]")), started, DateTime.Now)
    End Function

    ' Refusals: a wrong extension and too little free space stop before any work or file.
    <Fact>
    Public Async Function ExecuteAsyncRefusesWrongExtensionAndFullDisk() As Task
        Dim recorder As New Recorder()
        ' Both backups share one recorder, so the empty check below covers both refusals.
        Dim wrong = NewBackup("ZbWrong", "wrong.zip", recorder)
        Assert.Contains("拡張子", (Await Assert.ThrowsAsync(Of BackupException)(Function() wrong.ExecuteAsync())).Message)

        Dim full = NewBackup("ZbDisk", "disk.bkz", recorder)
        ' FileService can be replaced after construction; here it forces the free-space refusal.
        full.FileService = New FullDisk()
        Assert.Contains("Cドライブ", (Await Assert.ThrowsAsync(Of BackupException)(Function() full.ExecuteAsync())).Message)

        Assert.Empty(recorder.Reports)
        Assert.Empty(Directory.GetFiles(dir))
    End Function

    ' Job 2: the file at BackupFullPath becomes a row of the given table.
    <Fact>
    Public Async Function SaveFileToTableAsyncStoresTheFile() As Task
        Dim backup = NewBackup("ZbSave", "save.bkz", New Recorder())
        sql.Execute("ZbSave", "CREATE TABLE [T_保存] ([ファイル名] nvarchar(255) NULL, [データ] varbinary(max) NULL)")
        ' The 70,000 bytes cycle from 0 to 250 (byte 251 is 0 again), so a truncated or shifted
        ' copy fails the comparison.
        Dim bytes = Enumerable.Range(0, 70000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(Path.Combine(dir, "save.bkz"), bytes)

        Await backup.SaveFileToTableAsync("T_保存")

        ' The row takes the file name from BackupFullPath, not the full path.
        Assert.Equal("save.bkz", sql.Scalar("ZbSave", "SELECT [ファイル名] FROM [T_保存]"))
        Assert.Equal(bytes, DirectCast(sql.Scalar("ZbSave", "SELECT [データ] FROM [T_保存]"), Byte()))
    End Function
End Class
