Module Zmienne
    Public DBServerName As String
    ''' <summary>
    ''' This default applies only until Init overwrites it from the stored settings.
    ''' </summary>
    Public CalritixCommonDatabaseName As String = "CalritixCommon"

    Public Authorization As Integer
    Public Login As String, Password As String

    Private _initialized As Boolean = False

    Public Sub ReInit()
        ' Clearing the flag lets Init pass its guard and reread all stored settings.
        _initialized = False
        Init()
    End Sub

    Public Sub Init()
        If _initialized Then Return

        Dim b As CalritixLib.CalritixRegistry.structSettings
        b = CalritixLib.CalritixRegistry.GetSettings()
        DBServerName = b.ServerName
        CalritixCommonDatabaseName = b.CommonDbName
        Authorization = b.Authorization
        Login = b.Login
        Password = b.Password

        _initialized = True
    End Sub
End Module
