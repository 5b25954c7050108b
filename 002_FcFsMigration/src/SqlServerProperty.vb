Imports System.Text.RegularExpressions
Imports Microsoft.Practices.Unity

Class SqlServerProperty

    Public Property CurrentProductVersion As Version

    Public Property NewProductVersion As Version

    Public ReadOnly Property CurrentProductVersionIsNewerOrEqual As Boolean
        Get
            ' An unknown version never counts as newer, so on its own it never yields NeedNot.
            If CurrentProductVersion Is Nothing OrElse NewProductVersion Is Nothing Then
                Return False
            End If
            ' Minor versions are ignored: current 12.0 against new 12.5 gives True.
            Return CurrentProductVersion.Major >= NewProductVersion.Major
        End Get
    End Property

    Public ReadOnly Property CurrentProductVersionSupportsFilestream As Boolean
        Get
            If CurrentProductVersion Is Nothing Then
                Return False
            End If
            ' An unknown version gives False.
            Return CurrentProductVersion.Major >= 12 ' このメジャーバージョン以降はファイルストリームに対応している
        End Get
    End Property

    Public Property CurrentVersionDescription As String

    Public ReadOnly Property CurrentArchitectureIs64Bit As Boolean
        Get
            ' Matches "x64)" anywhere in the description, ignoring case. CurrentVersionDescription
            ' must be set before this is read.
            Return Regex.IsMatch(CurrentVersionDescription, Regex.Escape("X64)"), RegexOptions.IgnoreCase)
        End Get
    End Property

    Public Property OldInstanceDataDirectory As String

    Public Property CurrentInstanceDataDirectory As String

    Friend DiContainer As IUnityContainer

    <Dependency>
    Protected Property DataAccessService As DataAccessService

    <Dependency>
    Protected Property FileService As FileService

    <Dependency>
    Protected Property ProcessService As ProcessService

    Public Sub New()
        DiContainer = UnityHelper.GetPropertInjectionContainer(Me)
    End Sub

End Class
