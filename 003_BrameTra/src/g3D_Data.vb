''' <summary>
''' A structure, so assignment copies every field. It bundles display text, font, colour and
''' placement with surface, light and dark shadow colours and optional gradient colours.
''' </summary>
Public Structure g3D_Data
	Public 文字列 As String
	Public 文字フォント As Font
	Public 文字色 As Color
	Public 文字表示位置 As en.表示位置
	Public 文字表示X座標 As Integer
	Public 文字表示Topマージン As Integer
	Public 表面色 As Color
	Public 明影色 As Color
	Public 暗影色 As Color
	Public Isグラデーション As Boolean
	Public 開始_暗影色 As Color
	Public 終了_明影色 As Color
End Structure
