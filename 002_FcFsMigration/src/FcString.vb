''' <summary>
''' String helpers the commands call unqualified: BrameTra's date and escape forms, and the text
''' form of stored program chunks.
''' </summary>
Friend Module FcString

    Public Function 西暦YMDHMS(d As Date) As String
        Return BrameTra.fc.d日付関係.西暦YMDHMS(d)
    End Function

    Public Function EncodeChar(value As String, Optional is制御文字を通常の文字列に変換 As Boolean = True) As String
        Return BrameTra.fc.s文字関係.EncodeChar(value, is制御文字を通常の文字列に変換)
    End Function

    ''' <summary>
    ''' Two lower-case hex digits a byte, one string for each 2048 bytes (4096 characters), the form
    ''' the web application's BinarySerializer.FcStringToBytes reads back.
    ''' </summary>
    Public Function ConvertByte2String(bytes As Byte()) As List(Of String)
        Dim chunks As New List(Of String)
        For offset = 0 To bytes.Length - 1 Step 2048
            Dim length = Math.Min(2048, bytes.Length - offset)
            chunks.Add(BitConverter.ToString(bytes, offset, length).Replace("-", "").ToLowerInvariant())
        Next
        Return chunks
    End Function

End Module
