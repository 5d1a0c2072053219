''' <summary>
''' Holds shared database connection settings that Init copies once from CalritixLib's registry
''' settings, while ReInit clears the guard flag so the values are read again.
''' </summary>
Module Zmienne
    Public DBServerName As String
    ''' <summary>
    ''' This default stays in effect only until Init replaces it with the configured name.
    ''' </summary>
    Public CalritixCommonDatabaseName As String = "CalritixCommon"

    Public Authorization As Integer
    Public Login As String, Password As String

    Private _initialized As Boolean = False

    Public Sub ReInit()
        _initialized = False
        Init()
    End Sub

    Public Sub Init()
        ' Repeated calls keep the values already loaded.
        If _initialized Then Return

        Dim settings As CalritixLib.CalritixRegistry.structSettings
        settings = CalritixLib.CalritixRegistry.GetSettings()
        DBServerName = settings.ServerName
        CalritixCommonDatabaseName = settings.CommonDbName
        Authorization = settings.Authorization
        Login = settings.Login
        Password = settings.Password

        _initialized = True
    End Sub
End Module
