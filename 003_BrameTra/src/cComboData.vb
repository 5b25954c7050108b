''' <summary>
''' Represents one combo box entry: a display made of one or more text segments plus a separate key.
''' Each constructor creates the segment list, appends segments in argument order through
''' _MyAddItem, then stores the key. ToString joins the segment texts for display, while the shared
''' _pValue reads the key back from a ComboBox's selected entry, so entries read that way must be of
''' this type.
''' </summary>
Public Class cComboData
    ''' <summary>
    ''' One display segment; _MyAddItem fills only the text, colour, colour flag and position, so
    ''' Is表示テキスト太字, Isプロポーショナルフォント and フォントサイズ keep their defaults False, False and 0.
    ''' </summary>
    Structure ComboTextItem
        Dim 表示テキスト As String
        Dim Is色指定 As Boolean
        Dim 表示色 As Color
        Dim 表示位置 As Integer 'mm単位
        Dim Is表示テキスト太字 As Boolean
        Dim Isプロポーショナルフォント As Boolean
        Dim フォントサイズ As Integer
    End Structure
    ''' <summary>
    ''' Segments in the order added; every constructor creates this list anew before its first
    ''' _MyAddItem call.
    ''' </summary>
    Public 表示テキスト情報 As List(Of ComboTextItem)
    ''' <summary>
    ''' The value _pValue returns; it plays no part in ToString, so two entries may show the same
    ''' text yet carry different keys.
    ''' </summary>
    Public 内部キー As String

    Public Overrides Function ToString() As String
        'テキストを取り出す
        Dim sb As New Text.StringBuilder
        ' Positions and colours are ignored here and texts are joined with no separator, so
        ' segments "A" at 0 and "B" at 30 yield "AB".
        For Each cti As ComboTextItem In 表示テキスト情報
            sb.Append(cti.表示テキスト)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Shortest form: a single segment at position 0.
    ''' </summary>
    Sub New(ByVal p表示テキスト1 As String, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        ' Colourless overloads always put the first segment at position 0, black, with Is色指定
        ' False.
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        内部キー = p内部キー
    End Sub
    ''' <summary>
    ''' Each further segment takes its own position in mm, stays black and uncoloured, and is
    ''' appended in the order given.
    ''' </summary>
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示テキスト2 As String, ByVal p表示位置2 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        Call _MyAddItem(p表示テキスト2, False, Color.Black, p表示位置2)
        内部キー = p内部キー
    End Sub
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示テキスト2 As String, ByVal p表示位置2 As Integer, ByVal p表示テキスト3 As String, ByVal p表示位置3 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        Call _MyAddItem(p表示テキスト2, False, Color.Black, p表示位置2)
        Call _MyAddItem(p表示テキスト3, False, Color.Black, p表示位置3)
        内部キー = p内部キー
    End Sub
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示テキスト2 As String, ByVal p表示位置2 As Integer, ByVal p表示テキスト3 As String, ByVal p表示位置3 As Integer, ByVal p表示テキスト4 As String, ByVal p表示位置4 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        Call _MyAddItem(p表示テキスト2, False, Color.Black, p表示位置2)
        Call _MyAddItem(p表示テキスト3, False, Color.Black, p表示位置3)
        Call _MyAddItem(p表示テキスト4, False, Color.Black, p表示位置4)
        内部キー = p内部キー
    End Sub
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示テキスト2 As String, ByVal p表示位置2 As Integer, ByVal p表示テキスト3 As String, ByVal p表示位置3 As Integer, ByVal p表示テキスト4 As String, ByVal p表示位置4 As Integer, ByVal p表示テキスト5 As String, ByVal p表示位置5 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        Call _MyAddItem(p表示テキスト2, False, Color.Black, p表示位置2)
        Call _MyAddItem(p表示テキスト3, False, Color.Black, p表示位置3)
        Call _MyAddItem(p表示テキスト4, False, Color.Black, p表示位置4)
        Call _MyAddItem(p表示テキスト5, False, Color.Black, p表示位置5)
        内部キー = p内部キー
    End Sub
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示テキスト2 As String, ByVal p表示位置2 As Integer, ByVal p表示テキスト3 As String, ByVal p表示位置3 As Integer, ByVal p表示テキスト4 As String, ByVal p表示位置4 As Integer, ByVal p表示テキスト5 As String, ByVal p表示位置5 As Integer, ByVal p表示テキスト6 As String, ByVal p表示位置6 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        Call _MyAddItem(p表示テキスト2, False, Color.Black, p表示位置2)
        Call _MyAddItem(p表示テキスト3, False, Color.Black, p表示位置3)
        Call _MyAddItem(p表示テキスト4, False, Color.Black, p表示位置4)
        Call _MyAddItem(p表示テキスト5, False, Color.Black, p表示位置5)
        Call _MyAddItem(p表示テキスト6, False, Color.Black, p表示位置6)
        内部キー = p内部キー
    End Sub
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示テキスト2 As String, ByVal p表示位置2 As Integer, ByVal p表示テキスト3 As String, ByVal p表示位置3 As Integer, ByVal p表示テキスト4 As String, ByVal p表示位置4 As Integer, ByVal p表示テキスト5 As String, ByVal p表示位置5 As Integer, ByVal p表示テキスト6 As String, ByVal p表示位置6 As Integer, ByVal p表示テキスト7 As String, ByVal p表示位置7 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        Call _MyAddItem(p表示テキスト2, False, Color.Black, p表示位置2)
        Call _MyAddItem(p表示テキスト3, False, Color.Black, p表示位置3)
        Call _MyAddItem(p表示テキスト4, False, Color.Black, p表示位置4)
        Call _MyAddItem(p表示テキスト5, False, Color.Black, p表示位置5)
        Call _MyAddItem(p表示テキスト6, False, Color.Black, p表示位置6)
        Call _MyAddItem(p表示テキスト7, False, Color.Black, p表示位置7)

        内部キー = p内部キー
    End Sub
    ''' <summary>
    ''' Only the second segment takes p表示色2, and every segment here, that one included, gets Is色指定
    ''' False.
    ''' </summary>
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示テキスト2 As String, ByVal p表示色2 As Color, ByVal p表示位置2 As Integer, ByVal p表示テキスト3 As String, ByVal p表示位置3 As Integer, ByVal p表示テキスト4 As String, ByVal p表示位置4 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        Call _MyAddItem(p表示テキスト2, False, p表示色2, p表示位置2)
        Call _MyAddItem(p表示テキスト3, False, Color.Black, p表示位置3)
        Call _MyAddItem(p表示テキスト4, False, Color.Black, p表示位置4)
        内部キー = p内部キー
    End Sub
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示テキスト2 As String, ByVal p表示色2 As Color, ByVal p表示位置2 As Integer, ByVal p表示テキスト3 As String, ByVal p表示位置3 As Integer, ByVal p表示テキスト4 As String, ByVal p表示位置4 As Integer, ByVal p表示テキスト5 As String, ByVal p表示位置5 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, False, Color.Black, 0)
        Call _MyAddItem(p表示テキスト2, False, p表示色2, p表示位置2)
        Call _MyAddItem(p表示テキスト3, False, Color.Black, p表示位置3)
        Call _MyAddItem(p表示テキスト4, False, Color.Black, p表示位置4)
        Call _MyAddItem(p表示テキスト5, False, Color.Black, p表示位置5)
        内部キー = p内部キー
    End Sub

    ''' <summary>
    ''' 色指定有り。
    ''' </summary>
    ''' <param name="p表示テキスト1"></param>
    ''' <param name="p表示色1"></param>
    ''' <param name="p表示位置1"></param>
    ''' <param name="p内部キー"></param>
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示色1 As Color, ByVal p表示位置1 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        ' Colour overloads set Is色指定 True on each segment and take even the first segment's
        ' position from the argument instead of fixing it at 0.
        Call _MyAddItem(p表示テキスト1, True, p表示色1, p表示位置1)
        内部キー = p内部キー
    End Sub
    ''' <summary>
    ''' 色指定有り。
    ''' </summary>
    ''' <param name="p表示テキスト1"></param>
    ''' <param name="p表示色1"></param>
    ''' <param name="p表示位置1"></param>
    ''' <param name="p表示テキスト2"></param>
    ''' <param name="p表示色2"></param>
    ''' <param name="p表示位置2"></param>
    ''' <param name="p内部キー"></param>
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示色1 As Color, ByVal p表示位置1 As Integer, ByVal p表示テキスト2 As String, ByVal p表示色2 As Color, ByVal p表示位置2 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        ' Each segment keeps its own colour; passing Color.Black still sets Is色指定 True.
        Call _MyAddItem(p表示テキスト1, True, p表示色1, p表示位置1)
        Call _MyAddItem(p表示テキスト2, True, p表示色2, p表示位置2)
        内部キー = p内部キー

    End Sub
    ''' <summary>
    ''' 色指定有り。
    ''' </summary>
    ''' <param name="p表示テキスト1"></param>
    ''' <param name="p表示色1"></param>
    ''' <param name="p表示位置1"></param>
    ''' <param name="p表示テキスト2"></param>
    ''' <param name="p表示色2"></param>
    ''' <param name="p表示位置2"></param>
    ''' <param name="p表示テキスト3"></param>
    ''' <param name="p表示色3"></param>
    ''' <param name="p表示位置3"></param>
    ''' <param name="p内部キー"></param>
    Sub New(ByVal p表示テキスト1 As String, ByVal p表示色1 As Color, ByVal p表示位置1 As Integer, ByVal p表示テキスト2 As String, ByVal p表示色2 As Color, ByVal p表示位置2 As Integer, ByVal p表示テキスト3 As String, ByVal p表示色3 As Color, ByVal p表示位置3 As Integer, ByVal p内部キー As String)
        表示テキスト情報 = New List(Of ComboTextItem)
        Call _MyAddItem(p表示テキスト1, True, p表示色1, p表示位置1)
        Call _MyAddItem(p表示テキスト2, True, p表示色2, p表示位置2)
        Call _MyAddItem(p表示テキスト3, True, p表示色3, p表示位置3)
        内部キー = p内部キー
    End Sub

    ''' <summary>
    ''' Builds one segment and appends it to 表示テキスト情報, which must already exist or Add throws;
    ''' ComboTextItem is a structure, so Add stores a copy, which is why all fields are set before
    ''' that call.
    ''' </summary>
    Sub _MyAddItem(ByVal p表示テキスト As String, ByVal pIs色指定 As Boolean, ByVal p表示色 As Color, ByVal p表示位置 As Integer)
        Dim cti As New ComboTextItem
        With cti
            .表示テキスト = p表示テキスト
            .表示色 = p表示色
            .Is色指定 = pIs色指定
            .表示位置 = p表示位置
            表示テキスト情報.Add(cti)
        End With
    End Sub
    ''' <summary>
    ''' Returns the selected entry's 内部キー, or an empty string when nothing is selected; if the
    ''' selected item is some other type, the CType conversion throws InvalidCastException.
    ''' </summary>
    Public Shared ReadOnly Property _pValue(combo As ComboBox) As String
        Get
            '未選択時はNothingが返る。
            Return If(combo.SelectedItem Is Nothing, "", CType(combo.SelectedItem, cComboData).内部キー)
        End Get
    End Property


End Class
