Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' JSON の変換（読込結果のエンコードとリクエスト本文のデコード）
''' </summary>
''' <remarks>
''' Newtonsoft.Json を下に使う。デコードはオブジェクトを Hashtable、配列を ArrayList、
''' null を Nothing、そのほかの値を文字列に戻す（呼び出し側は値を文字列として扱う）。
''' </remarks>
Public Module JSON

    ''' <summary>
    ''' Dictionary / ArrayList / 値を JSON 文字列にする
    ''' </summary>
    Public Function データエンコード(ByVal value As Object) As String
        ' With default settings, a dictionary becomes a JSON object, an ArrayList becomes an array
        ' and Nothing becomes null.
        Return JsonConvert.SerializeObject(value)
    End Function

    ''' <summary>
    ''' JSON 文字列をオブジェクト（Hashtable）・配列（ArrayList）・値に戻す
    ''' </summary>
    Public Function データデコード(ByVal jsonString As String) As Object
        Using reader As New JsonTextReader(New IO.StringReader(jsonString))
            ' Without this, date-like strings would be parsed into Date values and then rewritten
            ' in another format. With it, they come back exactly as written.
            reader.DateParseHandling = DateParseHandling.None
            Return ToObject(JToken.ReadFrom(reader))
        End Using
    End Function

    Private Function ToObject(ByVal token As JToken) As Object
        Select Case token.Type
            Case JTokenType.Object
                Dim table As New Hashtable
                For Each prop As JProperty In CType(token, JObject).Properties()
                    ' Hashtable keys compare with ordinal Equals, so property names stay
                    ' case-sensitive.
                    table(prop.Name) = ToObject(prop.Value)
                Next
                Return table
            Case JTokenType.Array
                Dim list As New ArrayList
                For Each item As JToken In CType(token, JArray)
                    list.Add(ToObject(item))
                Next
                Return list
            ' A null property still gets a Hashtable entry, and its value is Nothing.
            Case JTokenType.Null, JTokenType.Undefined
                Return Nothing
            Case Else
                ' Numbers and booleans become invariant text, so 1.5 gives "1.5" under any culture
                ' and true gives "True".
                Return Convert.ToString(CType(token, JValue).Value, Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

End Module
