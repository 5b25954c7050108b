' Enables FILESTREAM on a SQL Server instance through the SQL Server WMI provider. It connects to
' the version-specific namespace, finds the instance's FileStreamSettings objects and calls
' EnableFileStream on each, throwing when a call reports a nonzero result.
Imports System.Management

Public Class SystemManagementService
  Public Overridable Sub EnableInstanceFilestream(majorVersion As Int32, instanceName As String)
    Dim scopePath = String.Format("\\.\root\Microsoft\SqlServer\ComputerManagement{0}", majorVersion)
    ' Backslashes and single quotes are escaped so the name fits inside the quoted WQL literal,
    ' and Nothing becomes an empty name.
    Dim escapedInstanceName = If(instanceName, String.Empty).Replace("\", "\\").Replace("'", "\'")
    Dim queryString = String.Format("SELECT * FROM FileStreamSettings WHERE InstanceName='{0}'", escapedInstanceName)
    Dim providerArchitecture As Int32 = If(Environment.Is64BitOperatingSystem, 64, 32)
    Dim scope = New ManagementScope(scopePath)
    ' Selects the provider matching the OS bitness, either 64 or 32.
    scope.Options.Context.Add("__ProviderArchitecture", providerArchitecture)
    scope.Connect()
    Dim query = New WqlObjectQuery(queryString)
    Dim searcher = New ManagementObjectSearcher(scope, query)
    Dim result As ManagementObjectCollection = searcher.Get()
    ' If no instance matches, the loop does not run and no error is raised.
    For Each item As ManagementObject In result
      Dim methodParams = item.GetMethodParameters("EnableFileStream")
      methodParams.Item("AccessLevel") = 3
      methodParams.Item("ShareName") = "SQLFS_VELTATIXV6"
      Dim resultParams = item.InvokeMethod("EnableFileStream", methodParams, Nothing)
      Dim returnValue As UInt32
      If resultParams IsNot Nothing Then
        ' A missing result object leaves returnValue at 0, which counts as success.
        returnValue = CUInt(resultParams.GetPropertyValue("ReturnValue"))
      End If
      If returnValue <> 0 Then Throw New Exception($"FILESTREAM を有効にできませんでした。（{returnValue}）")
    Next
  End Sub
End Class
