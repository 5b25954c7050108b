' Classifies the running Windows release by the major and minor version numbers, read once from
' the OS version when the class is first used. Each server property returns its paired client
' property because both releases share the same number.
Imports System
Public MustInherit Class WindowsVersions
  Private Shared os As OperatingSystem = Environment.OSVersion
  Public Shared ReadOnly Property win10 As Boolean
    Get
      ' Any major version of 10 or above counts, including later releases.
      If (os.Version.Major >= 10) Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property
  Public Shared ReadOnly Property win8 As Boolean
    Get
      ' Version 6.2 gives True here, while 6.3 matches none of these properties.
      Return (os.Version.Major = 6 And os.Version.Minor = 2)
    End Get
  End Property
  Public Shared ReadOnly Property win2012server As Boolean
    Get
      ' Since client and server share version 6.2, this cannot tell them apart.
      Return win8
    End Get
  End Property
  Public Shared ReadOnly Property win7 As Boolean
    Get
      Return (os.Version.Major = 6 And os.Version.Minor = 1)
    End Get
  End Property
  Public Shared ReadOnly Property win2008R2server As Boolean
    Get
      Return win7
    End Get
  End Property
  Public Shared ReadOnly Property vista As Boolean
    Get
      Return (os.Version.Major = 6 And os.Version.Minor = 0)
    End Get
  End Property
  Public Shared ReadOnly Property win2008server As Boolean
    Get
      Return vista
    End Get
  End Property
  Public Shared ReadOnly Property XP As Boolean
    Get
      Return (os.Version.Major = 5 And os.Version.Minor = 1)
    End Get
  End Property
  Public Shared ReadOnly Property win2003server As Boolean
    Get
      Return (os.Version.Major = 5 And os.Version.Minor = 2)
    End Get
  End Property
End Class
