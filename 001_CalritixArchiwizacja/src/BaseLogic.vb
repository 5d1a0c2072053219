''' <summary>
''' Holds the connection string that the other classes pass to ADONET calls. The constructors either
''' take a finished string or build one with ADONET.BuildConnection, from Zmienne's stored
''' credentials or from explicit ones; an Authorization of 0 becomes False and any other value True.
''' </summary>
Class BaseLogic

    Private _ConnectionString As String


    Public Sub New(ByVal ConnectionString As String)
        _ConnectionString = ConnectionString
    End Sub

    Public Sub New(ByVal Server As String, ByVal DatabaseName As String)
        Dim auth As Boolean = True
        If Zmienne.Authorization = 0 Then auth = False
        _ConnectionString = ADONET.BuildConnection(Server, DatabaseName, auth, Zmienne.Login, Zmienne.Password)
    End Sub

    Public Sub New(ByVal Server As String, ByVal DatabaseName As String, ByVal Authorization As Integer, ByVal Login As String, ByVal Password As String)
        _ConnectionString = ADONET.BuildConnection(Server, DatabaseName, CBool(Authorization), Login, Password)
    End Sub

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
    End Property

End Class
