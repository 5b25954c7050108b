Imports System.Data.SqlClient
Imports System.IO.Compression
Imports BrameTra

Partial Class Restore
	Implements IDisposable

#Region "インターフェース定義"
	Private backupParameter_ As BackupParameter
	Private LoggerHelper As LoggerHelper
	Private fileService As FileService
	Private backupRestoreDao As BackupRestoreDao


#End Region

	''' <summary>
	''' Creates the logger and file service; the parameter and DAO fields are left Nothing by this
	''' constructor.
	''' </summary>
	Public Sub New()
		LoggerHelper = New LoggerHelper()
		fileService = New FileService()
	End Sub




#Region "Dispose"

	Private isDisposed As Boolean

	''' <summary>
	''' Repeat calls return at once; the SQL connection is released only when isDisposing is True.
	''' </summary>
	Protected Overridable Sub Dispose(isDisposing As Boolean)
		If isDisposed Then
			Return
		End If

		If isDisposing Then
			If sqlConnection IsNot Nothing Then
				sqlConnection.Dispose()
			End If
		End If

		' Marked even when isDisposing is False, so a later explicit Dispose will not release the
		' connection.
		isDisposed = True
	End Sub

	
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		' With cleanup done, the runtime is told not to finalize this object.
		GC.SuppressFinalize(Me)
	End Sub

#End Region
End Class
