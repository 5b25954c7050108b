''' <summary>
''' Holds facts about one database: its name, the IsSisetsu flag, trial status, and the
''' JigyoshoNumber and NinshoNumber values.
''' </summary>
Public Class DatabaseContext

    Public Property DatabaseName As String

    Public Property IsSisetsu As Boolean

    ''' <summary>
    ''' 体験版かどうか
    ''' （事業所テーブルは存在するが、事業所番号レコードが存在しないデータベース）
    ''' </summary>
    Public Property IsTrialEdition As Boolean

    Public Property JigyoshoNumber As String

    Public Property NinshoNumber As String

End Class
