''' <summary>
''' Converts byte arrays to text and back in two forms: Base64 through the framework Convert class,
''' and a lowercase hexadecimal string with two digits per byte. FcStringToBytes reverses
''' BytesToFcString by reading the string back two characters at a time.
''' </summary>
Public Module BinarySerializer

    ''' <summary>
    ''' バイナリ化した文字列
    ''' </summary>
    ''' <param name="byteData">バイナリデータ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BytesToBase64(ByVal byteData() As Byte) As String
        Return Convert.ToBase64String(byteData)
    End Function

    ''' <summary>
    ''' バイナリ化した文字列をバイナリデータに
    ''' </summary>
    ''' <param name="base64">バイナリ化した文字列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Base64ToBytes(ByVal base64 As String) As Byte()
        Return Convert.FromBase64String(base64)
    End Function

    ''' <summary>
    ''' バッファをバイナリ化した文字列
    ''' </summary>
    ''' <param name="byteData">バイナリデータ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BytesToFcString(ByVal byteData() As Byte) As String
        Dim fcString As String = ""
        Dim str As System.Text.StringBuilder
        str = New System.Text.StringBuilder
        For lngCount = 0 To byteData.Length - 1
            Dim hexstr As String = Convert.ToString(byteData(lngCount), 16)
            ' For values below 16, Convert.ToString(b, 16) gives one digit, so 10 becomes "a" and
            ' is padded to "0a"; keeping every byte at two characters is what FcStringToBytes
            ' depends on.
            If 1 = Len(hexstr) Then str.Append("0")
            str.Append(hexstr)
            ' At 4096 characters (2048 bytes) the chunk moves to fcString and a new builder
            ' starts; the remainder is flushed after the loop, and empty input returns "".
            If (4096 = str.Length) Then
                fcString += str.ToString()
                str = New System.Text.StringBuilder
            End If
        Next
        If (str.Length > 0) Then
            fcString += str.ToString()
        End If
        Return fcString
    End Function

    ''' <summary>
    ''' バイナリ化した文字列を戻す
    ''' </summary>
    ''' <param name="fcString">文字列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FcStringToBytes(ByVal fcString As String) As Byte()
        '変換後バイナリ
        Dim byteData() As Byte = New Byte(2047) {}
        Dim index As Integer
        index = -1
        ' The array holds half the character count, rounded down, so "0aff" gives two bytes.
        ReDim byteData(CInt(Fix(fcString.Length / 2)) - 1)
        For i = 0 To fcString.Length - 1 Step 2
            index += 1
            ' Mid is 1-based, so i + 1 reads the pair that starts at zero-based position i; "ff"
            ' parses to 255.
            byteData(index) = Convert.ToByte(Mid(fcString, i + 1, 2), 16)
        Next
        Return byteData
    End Function

End Module
