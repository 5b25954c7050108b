' Declares an IDispatch-bound COM shortcut interface that exposes only the shortcut's full name
' and target path.
Imports FcFsMigration
Imports System.Runtime.InteropServices
Imports System.Reflection

Namespace Global.IWshRuntimeLibrary

    <ComImport, Guid("F935DC23-1CF0-11D0-ADB9-00C04FD58A0B"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), DefaultMember("FullName")> _
    Public Interface IWshShortcut
        ''' <summary>
        ''' Dispatch id 0 matches the DefaultMember attribute above.
        ''' </summary>
        <DispId(0)> _
        ReadOnly Property FullName As String

        <DispId(1005)> _
        Property TargetPath As String

    End Interface

End Namespace
