' Copies a bundled client program into each installed program directory of the current major
' version. CanExecuteAsync only checks that at least one of the two bundle patterns finds a file.
' ExecuteAsync gets the major version from an updater context and scans C:\ for matching
' directories. It then picks the bundle pattern by which executable each directory holds, and
' copies the file into that directory. The constructor fills the Dependency properties through
' property injection, so both methods rely on that having happened.
Imports ZalteRo
Imports Unity

Class ProgramFileStoreCommand

    Implements IMigrationCommand

    Friend DiContainer As IUnityContainer

    Public Property ResultMessage As String Implements IMigrationCommand.ResultMessage

    Public Property NeedToRestartOs As Boolean Implements IMigrationCommand.NeedToRestartOs

    <Dependency>
    Protected Property FileService As FileService

    <Dependency>
    Protected Property UpdaterContextService As UpdaterContextService

    Public Sub New()
        DiContainer = UnityHelper.GetPropertyInjectionContainer(Me)
    End Sub

    Public Function CanExecuteAsync(parameter As CommandParameter) As Task(Of CommandExecutability) Implements IMigrationCommand.CanExecuteAsync

        ' The result is CanNot only when neither the Kyotaku nor the Sisetsu pattern finds a
        ' bundled file; either one alone is enough for Can.
        If FileService.GetBundleResourcePath(FileService.KyotakuExFileNamePattern) Is Nothing AndAlso FileService.GetBundleResourcePath(FileService.SisetsuExFileNamePattern) Is Nothing Then
            Return Task.FromResult(New CommandExecutability() With {
                .Div = ExecutabilityDiv.CanNot,
                .Message = "アップデート用のクライアントプログラムが配置されていません。"
            })
        End If

        Return Task.FromResult(New CommandExecutability() With {
            .Div = ExecutabilityDiv.Can
        })

    End Function

    Protected Overridable Function CreateBinaryMigration(serverInstanceName As String, databaseName As String) As BinaryMigration
        Return New BinaryMigration(serverInstanceName, databaseName)
    End Function

    Public Async Function ExecuteAsync(context As CommandParameter, progress As IProgress(Of ProgressReport)) As Task Implements IMigrationCommand.ExecuteAsync
        progress.Report(New ProgressReport With {.ProcessedPercent = 0})

        Dim updater = Await Me.UpdaterContextService.CreateUpdaterContextAsync().ConfigureAwait(False)
        Dim majorVersion = Me.UpdaterContextService.GetMajorVersion(updater)
        Dim dirs = Me.FileService.EnumerateDirectories("C:\", $"VeltaTixVer{majorVersion}*").ToArray()
        Dim count = 0

        For Each dir As String In dirs
            count += 1

            ' Multiplying before integer division keeps the percent exact enough: with 3
            ' directories the first gives 100\3 = 33, and the last always gives 100.
            progress.Report(New ProgressReport With {.ProcessedPercent = (count * 100) \ dirs.Length, .Message = dir})

            Dim fileNamePattern As String

            ' The plain executable name is checked first and selects the Kyotaku bundle; the name
            ' ending in S selects the Sisetsu bundle.
            If Me.FileService.EnumerateFiles(dir, $"VeltaTixV{majorVersion}.exe").Any() Then
                fileNamePattern = FcFsMigration.FileService.KyotakuExFileNamePattern
            ElseIf Me.FileService.EnumerateFiles(dir, $"VeltaTixV{majorVersion}S.exe").Any() Then
                fileNamePattern = FcFsMigration.FileService.SisetsuExFileNamePattern
            Else
                ' A directory holding neither executable is not a program directory for this
                ' version and is skipped.
                Continue For
            End If

            Dim filePath = Me.FileService.GetBundleResourcePath(fileNamePattern)

            ' A directory whose edition has no bundled file is skipped instead of failing the
            ' whole run.
            If filePath Is Nothing Then Continue For

            ' The copy keeps the bundled file's own name, placed directly inside the program
            ' directory.
            Me.FileService.CopyIfNotExists(filePath, System.IO.Path.Combine(dir, System.IO.Path.GetFileName(filePath)))
        Next

        progress.Report(New ProgressReport With {.ProcessedPercent = 100})
    End Function

End Class
