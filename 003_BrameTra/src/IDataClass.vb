''' <summary>
''' Implementers expose 更新キー and 最終更新日 and the two parameterless subs LoadData_直後の処理 and
''' SaveData_直前の処理.
''' </summary>
Public Interface IDataClass
	Property 更新キー As String

	Property 最終更新日 As DateTime

	Sub LoadData_直後の処理()

	Sub SaveData_直前の処理()

End Interface
