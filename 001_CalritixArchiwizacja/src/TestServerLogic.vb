''' <summary>
''' Tests a server by listing the databases on master, using the credentials passed in rather than
''' the stored ones. A list with no rows gives ConnectionFailure. Otherwise the result is
''' ConnectionOKBazaOk when a name matches the common database name after trimming and ignoring
''' case, and ConnectionOKBazaFailure when none matches.
''' </summary>
Class TestServerLogic
    Inherits BaseLogic

    Enum TestServerResult
        ConnectionFailure = 0
        ConnectionOKBazaOk = 1
        ConnectionOKBazaFailure = 2
    End Enum

    Public Sub New(ByVal Server As String, ByVal Authorization As Integer, ByVal Login As String, ByVal Password As String)
        MyBase.New(Server, "master", Authorization, Login, Password)
    End Sub

    Private Function GetDatabases() As DataTable

        Dim sSql As String = "select name, filename from sysdatabases"

        sSql &= " ORDER BY name"
        Dim dt As DataTable = ADONET.GetQuery(ConnectionString, sSql, True)
        Return dt
    End Function

    Public Function TestServer() As TestServerResult

        Dim rc As TestServerResult = TestServerResult.ConnectionFailure

        Dim dt As DataTable = GetDatabases()

        If ADONET.DTRowCount(dt) < 1 Then Return rc

        ' Rows came back, so the connection worked; the common database counts as missing until a
        ' row matches it.
        rc = TestServerResult.ConnectionOKBazaFailure

        Dim bazaCommon As String = Zmienne.CalritixCommonDatabaseName.ToLower()

        Dim row As DataRow
        Dim dbname As String

        For Each row In dt.Rows
            dbname = row("name").ToString
            If dbname.Trim().ToLower() = bazaCommon Then
                rc = TestServerResult.ConnectionOKBazaOk
                Exit For
            End If
        Next

        Return rc

    End Function
End Class
