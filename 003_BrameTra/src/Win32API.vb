Imports System.IO

''' <summary>
''' Windows API wrappers written with .NET, so that they run where kernel32 cannot be loaded.
''' </summary>
Public Module Win32API
    ''' <summary>The kind of the drive of rootPath ("C:" or "C:\"), as kernel32 GetDriveType numbers it.</summary>
    Public Function GetDriveType(rootPath As String) As Integer
        Dim name As String = If(rootPath, "").TrimEnd("\"c, "/"c)
        For Each d As DriveInfo In DriveInfo.GetDrives()
            If String.Equals(d.Name.TrimEnd("\"c, "/"c), name, StringComparison.OrdinalIgnoreCase) OrElse (name = "" AndAlso d.Name = "/") Then
                Select Case d.DriveType
                    Case IO.DriveType.Removable : Return en.DriveType.Removable
                    Case IO.DriveType.Fixed : Return en.DriveType.Fixed
                    Case IO.DriveType.Network : Return en.DriveType.Remote
                    Case IO.DriveType.CDRom : Return en.DriveType.CDRom
                    Case IO.DriveType.Ram : Return en.DriveType.RamDisk
                    Case Else : Return en.DriveType.DRIVE_UNKNOWN
                End Select
            End If
        Next
        Return en.DriveType.DRIVE_NOT_READY
    End Function
End Module
