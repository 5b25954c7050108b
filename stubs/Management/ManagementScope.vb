' Stand-in for the framework's System.Management scope and options (WMI), which Mono does not
' implement. Only the SQL Server configuration namespace
' (root\Microsoft\SqlServer\ComputerManagement<N>) is served; see ManagementObject.vb.
Imports System.Collections.Specialized

Namespace System.Management
    Public Class ManagementScope
        Private ReadOnly _path As String

        Public Sub New(path As String)
            _path = path
            Options = New ConnectionOptions()
        End Sub

        Public Property Options As ConnectionOptions

        ''' <summary>
        ''' Checks the path for the ComputerManagement namespace, else throws NotSupportedException;
        ''' the framework's Connect opens a WMI connection instead.
        ''' </summary>
        Public Sub Connect()
            If _path Is Nothing OrElse _path.IndexOf("\root\Microsoft\SqlServer\ComputerManagement", StringComparison.OrdinalIgnoreCase) < 0 Then
                Throw New NotSupportedException("The WMI stand-in serves only root\Microsoft\SqlServer\ComputerManagement<N>, not " & _path & ".")
            End If
        End Sub
    End Class

    Public MustInherit Class ManagementOptions
        Public Property Context As New ManagementNamedValueCollection()
    End Class

    Public Class ConnectionOptions
        Inherits ManagementOptions
    End Class

    Public Class InvokeMethodOptions
        Inherits ManagementOptions
    End Class

    Public Class ManagementNamedValueCollection
        Inherits NameObjectCollectionBase

        Public Sub Add(name As String, value As Object)
            BaseSet(name, value)
        End Sub
    End Class
End Namespace
