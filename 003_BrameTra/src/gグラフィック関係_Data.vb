''' <summary>
''' Graphics helpers (fc.gグラフィック関係, fc.gグラフィック関係_印刷専用): nothing in this library
''' calls a member of it; the programs that draw add theirs.
''' </summary>
Public Structure gグラフィック関係_Data
    Public 文字 As g3D_Data
End Structure
