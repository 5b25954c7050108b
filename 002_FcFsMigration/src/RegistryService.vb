' Reads and writes Windows registry values for SQL Server instances: it reads port and key data,
' sets an instance's fixed TCP port, opens its Filestream settings key and queues this program to
' run at the next logon. Each method opens its own keys, and all but GetFilestreamKey close them
' before returning.
Imports Microsoft.Win32

Friend Class RegistryService
  ''' <summary>
  ''' Opens HKEY_LOCAL_MACHINE read-only in the process's default registry view. A missing key gives
  ''' Nothing rather than an empty array, as in the next two methods.
  ''' </summary>
  Public Overridable Function GetLocalMachineSubKeyNames(keyName As String) As String()
    Using key = Registry.LocalMachine.OpenSubKey(keyName, False)
      If key Is Nothing Then Return Nothing
      Return key.GetSubKeyNames()
    End Using
  End Function

  Public Overridable Function GetLocalMachineValueNames(keyName As String) As String()
    Using key = Registry.LocalMachine.OpenSubKey(keyName, False)
      If key Is Nothing Then Return Nothing
      Return key.GetValueNames()
    End Using
  End Function

  Public Overridable Function GetLocalMachineValue(keyName As String, valueName As String) As Object
    Using key = Registry.LocalMachine.OpenSubKey(keyName, False)
      If key Is Nothing Then Return Nothing
      Return key.GetValue(valueName)
    End Using
  End Function

  Public Overridable Function GetSqlServerTcpPort(instanceName As String) As Int32
    Using key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
      Dim path = String.Format("SOFTWARE\Microsoft\Microsoft SQL Server\{0}\MSSQLServer\SuperSocketNetLib\Tcp\IPAll", instanceName)
      Using subKey = key.OpenSubKey(path, False)
        Dim port As Int32
        ' DirectCast expects a string value, so a value stored as another type throws instead of
        ' reading as 0.
        If subKey IsNot Nothing AndAlso Int32.TryParse(DirectCast(subKey.GetValue("TcpPort"), String), port) Then
          Return port
        Else
          ' Nothing becomes 0 for Int32, so a missing key or a missing or non-numeric port reads as 0.
          Return Nothing
        End If
      End Using
    End Using
  End Function

  Public Overridable Sub SetSqlServerTcpPort(majorVersion As Int32, instanceName As String, port As Int32)
    Using key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
      ' The key name is built from the version and the instance, so 15 and X give MSSQL15.X. The
      ' key must already exist, otherwise OpenSubKey returns Nothing and the SetValue calls fail.
      Dim path = String.Format("SOFTWARE\Microsoft\Microsoft SQL Server\MSSQL{0}.{1}\MSSQLServer\SuperSocketNetLib\Tcp\IPAll", majorVersion, instanceName)
      Using subKey = key.OpenSubKey(path, True)
        subKey.SetValue("TcpDynamicPorts", "")
        subKey.SetValue("TcpPort", port.ToString())
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Returns the Filestream key opened writable and left open, so the caller must dispose it. It is
  ''' Nothing if the path is absent.
  ''' </summary>
  Public Overridable Function GetFilestreamKey(instanceDirName As String) As RegistryKey
    Dim key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
    Dim path = String.Format("SOFTWARE\Microsoft\Microsoft SQL Server\{0}\MSSQLServer\Filestream", instanceDirName)
    Return key.OpenSubKey(path, True)
  End Function

  Public Overridable Sub RunSelfAfterRestart()
    ' RunOnce entries under the current user run once at that user's next logon. The value name is
    ' the product name, so repeated calls overwrite the same entry.
    Using key = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\RunOnce", True)
      key.SetValue(Application.ProductName, Application.ExecutablePath)
    End Using
  End Sub
End Class
