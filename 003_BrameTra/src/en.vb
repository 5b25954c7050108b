''' <summary>
''' Enumerations shared by the library, referenced as en.&lt;name&gt;.
''' </summary>
Public NotInheritable Class en
    ''' <summary>
    ''' The private constructor stops en from being instantiated, so it serves only as a container
    ''' for the enums.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Drive kinds, with the values kernel32 GetDriveType reports.</summary>
    Public Enum DriveType
        ''' <summary>
        ''' 0 is the default of an unset DriveType variable.
        ''' </summary>
        DRIVE_UNKNOWN = 0
        DRIVE_NOT_READY = 1
        Removable = 2
        Fixed = 3
        Remote = 4
        CDRom = 5
        RamDisk = 6
    End Enum

    Public Enum FC_エディション
        居宅_支援版 = 0
        居宅_提供版 = 1
        高齢者住宅版 = 2
        生活介護版 = 3
        特養版 = 4
        小規模特養版 = 5
        老健版 = 6
        介護医療院版 = 7
    End Enum

    Public Enum メール着信モード
        メールなし = 0
        メールあり = 1
    End Enum

    Public Enum ソート順
        昇順 = 0
        降順 = 1
    End Enum

    Public Enum 印刷_セキュリティ考慮
        考慮しない = 0
        一部虫食い = 1
        全部墨塗り = 2
    End Enum

    Public Enum 表示位置
        左 = 0
        中央 = 1
        右 = 2
    End Enum

    ''' <summary>
    ''' Only one lock kind exists, and it is also the default value 0.
    ''' </summary>
    Public Enum LOCK_TYPE
        データベース = 0
    End Enum
End Class
