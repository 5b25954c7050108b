''' <summary>
''' Reads one value from an MSI package's Property table through the Windows Installer COM
''' automation object. The public method opens the package read-only and hands the database to the
''' protected overload, which runs a parameterized query on it. COM objects are released explicitly
''' once they have been used.
''' </summary>
Public Class WindowsInstallerService
  Const msiOpenDatabaseModeReadOnly As Int32 = 0

  Public Overridable Function GetPropertyValue(msiPath As String, propertyName As String) As String
    Dim installer As WindowsInstaller.Installer = CreateInstaller()
    Dim database As WindowsInstaller.Database = installer.OpenDatabase(msiPath, msiOpenDatabaseModeReadOnly)
    Try
      Return GetPropertyValue(database, propertyName)
    Finally
      Runtime.InteropServices.Marshal.ReleaseComObject(database)
      Runtime.InteropServices.Marshal.ReleaseComObject(installer)
    End Try
  End Function

  Protected Overridable Function CreateInstaller() As WindowsInstaller.Installer
    ' Creates the installer late-bound from its ProgID.
    Dim installerType = Type.GetTypeFromProgID("WindowsInstaller.Installer")
    Return Activator.CreateInstance(installerType)
  End Function

  Protected Overridable Function GetPropertyValue(database As WindowsInstaller.Database, propertyName As String) As String
    ' The ? placeholder is bound to field 1 of the parameter record, so the property name is never
    ' spliced into the SQL text.
    Dim query = "SELECT Value FROM Property WHERE Property=?"
    Dim view As WindowsInstaller.View = database.OpenView(query)
    Dim installer As WindowsInstaller.Installer = CreateInstaller()
    Try
      Dim parameters As WindowsInstaller.Record = installer.CreateRecord(1)
      parameters.StringData(1) = propertyName
      view.Execute(parameters)
    Finally
      Runtime.InteropServices.Marshal.ReleaseComObject(installer)
    End Try
    ' Fetch returns the first matching row, and its field 1 is the Value column.
    Dim record As WindowsInstaller.Record = view.Fetch()
    Runtime.InteropServices.Marshal.ReleaseComObject(view)
    ' No row for the property: Nothing.
    If record Is Nothing Then Return Nothing
    Try
      Return record(1)
    Finally
      Runtime.InteropServices.Marshal.ReleaseComObject(record)
    End Try
  End Function
End Class
