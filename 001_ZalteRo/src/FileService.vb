Imports System.IO

Public Class FileService
	''' <summary>
	''' Free space of the drive whose letter is given (e.g. "D"), in megabytes.
	''' </summary>
	Public Overridable Function GetDriveAvailableFreeMegabytes(drive As String) As Decimal
		Dim info As New DriveInfo(Path.GetPathRoot(Path.GetFullPath(drive & ":\")))
		Return CDec(info.AvailableFreeSpace) / 1024 / 1024
	End Function
End Class
