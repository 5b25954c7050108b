Imports System.Threading.Tasks

''' <summary>
''' BinaryMigrationCommand reads the database list again in ExecuteAsync instead of trusting what
''' CanExecuteAsync saw.
''' </summary>
Friend Interface IMigrationCommand

    ' 移行作業を行う。
    '
    ' progress コマンドの進行状況をできるだけきめ細かく報告してください。
    ' 
    ' コマンドの実装にあたっての注意：
    ' タイミングの問題があるため、コマンドを実行する時点で、対象データベースの状態が、最後にコマンドの引数等をチェックしてから
    ' 著しく変わっていることがあります。
    ' 例えば、バックアップコマンドを実行する時点ですべてのファーストケアがバックアップされていないことがあります。
    ' 依然としてすべてのファーストケアがアタッチされていると仮定して実装することは、コード量の多さから現実的に不可能です。
    ' なので、コマンドの処理は完全スキップを許容する前提で実装してください。
    Function ExecuteAsync(
             ByVal parameter As CommandParameter,
             ByVal progress As IProgress(Of ProgressReport)
             ) As Task

    ''' <summary>
    ''' このコマンドを実行可能かどうかを示す文字列です。
    ''' 実行不可能の場合、実行不可能な理由が記録されます。実行可能の場合、nullです。
    ''' </summary>
    Property ResultMessage As String

    ''' <summary>
    ''' 実行にOSの再起動が必要かどうかの値が入ります。
    ''' このコマンドを実行しない場合は、アクセスしてはいけません。
    ''' </summary>
    Property NeedToRestartOs As Boolean

    ''' <summary>
    ''' このコマンドの実行の可否を返します。
    ''' </summary>
    Function CanExecuteAsync(ByVal parameter As CommandParameter) As Task(Of CommandExecutability)

End Interface

''' <summary>
''' NeedNot means the work is already done, not blocked; BinaryMigrationCommand returns it when
''' VeltaTix databases exist but none is left to migrate.
''' </summary>
Public Enum ExecutabilityDiv

    ''' <summary>
    ''' コマンドを実行できます。
    ''' </summary>
    Can = 0

    ''' <summary>
    ''' コマンドを実行できません。例えば、対象のファーストケアがない場合にバックアップを取ろうとした場合などです。
    ''' </summary>
    CanNot = 1

    ''' <summary>
    ''' コマンドを実行する必要がありません。
    ''' </summary>
    NeedNot = 2

End Enum
