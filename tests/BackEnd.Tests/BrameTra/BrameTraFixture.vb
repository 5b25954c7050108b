Imports System.Globalization
Imports System.IO
Imports BrameTra
Imports System.Windows.Forms
Imports Xunit

' Windows Forms under Mono hangs when two test threads run message loops at once (seen with the
' service dialog beside other form tests), and several collections set process-wide state
' (BACKEND_SERVICES, the BrameTra modules): collections run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace BrameTraTests
''' <summary>
''' Sets BrameTra up as the desktop program runs it: messages to the log instead
''' of message boxes, the shipped ini files beside the library, and VeltaTix.Ini [MSEE] pointing at
''' the SQL Server stand-in, whose database holds the shipped schema (Data/K_管理情報.sql).
''' </summary>
Public Class BrameTraFixture
    Inherits SqlServerFixture

    Public Const Db As String = "VELTATIX"
    Public ReadOnly Log As New List(Of String)

    Public Sub New()
        aシステム関係_DATA._アウトプット_出力形式 = aシステム関係_DATA._アウトプット_出力形式_enum.evLog
        AddHandler aシステム関係_DATA._evLog, Sub(msg, ex) Log.Add(msg)
        ' The library looks for its files beside itself, which is a shadow copy under the test runner.
        Dim exeDir As String = fc.aシステム関係.実行時のEXEパス()
        For Each f In {"VeltaTix.Ini", "Message.Ini", "Color.Ini", Path.Combine("Data", "K_管理情報.sql")}
            Dim target = Path.Combine(exeDir, f)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            If Not String.Equals(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), target) Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), target, True)
        Next
        PropIni.SetString("MSEE", "instance", Instances(0))
        PropIni.SetString("MSEE", "uid", UserId)
        PropIni.SetString("MSEE", "pwd", Password)
        CreateFromScript(Db)
        fc._AdoObj_ReNew()
    End Sub
End Class

''' <summary>Runs each test under the Japanese culture the library is written for.</summary>
Public MustInherit Class JapaneseCultureTest
    Implements IDisposable
    Private ReadOnly previous As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Protected Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("ja-JP")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = previous
    End Sub
End Class

<CollectionDefinition("BrameTra")>
Public Class BrameTraCollection
    Implements ICollectionFixture(Of BrameTraFixture)
End Class
End Namespace

''' <summary>
''' One UI thread with a running message loop for the tests' forms and controls. Mono binds Windows
''' Forms' marshaling to the first thread that uses it, so that thread must keep pumping messages.
''' </summary>
Public Module UiThread
    Private ReadOnly host As Control = Start()

    Private Function Start() As Control
        Dim c As Control = Nothing
        Dim ready As New Threading.ManualResetEvent(False)
        Dim t As New Threading.Thread(Sub()
                                          c = New Control()
                                          c.CreateControl()
                                          Dim h = c.Handle
                                          ready.Set()
                                          Application.Run()
                                      End Sub) With {.IsBackground = True}
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        ready.WaitOne()
        Return c
    End Function

    Public Sub Run(action As Action)
        host.Invoke(action)
    End Sub
End Module
