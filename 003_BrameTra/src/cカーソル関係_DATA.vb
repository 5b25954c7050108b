''' <summary>
''' Sets the application's current cursor to the wait or default shape after processing pending
''' window messages.
''' </summary>
Public Structure cカーソル関係_DATA

    Public mC As Int32

    Public Sub WaitCursor(Optional ByVal ctl As Control = Nothing)
        Application.DoEvents()
        Cursor.Current = Cursors.WaitCursor
    End Sub

    Public Sub DefaultCursor(Optional ByVal ctl As Control = Nothing)
        Application.DoEvents()
        Cursor.Current = Cursors.Default
    End Sub
End Structure
