Imports System.IO

''' <summary>
''' ZalteRo's own constants (unqualified, Constants inside ZalteRo means this class).
''' </summary>
Friend NotInheritable Class Constants
	''' <summary>
	''' Folder of the binary migration marker files: "Migration" beside this library, created on
	''' first use.
	''' </summary>
	Public Shared Function GetMigrationDir() As String
		Dim dir = Path.Combine(Path.GetDirectoryName(GetType(Constants).Assembly.Location), "Migration")
		Directory.CreateDirectory(dir)
		Return dir
	End Function
End Class
