Imports System.Data.SqlClient
Imports System.Windows.Forms

Friend Class ADONET
    Public Shared Function BuildConnection(ByVal Server As String, ByVal DatabaseName As String, ByVal Auth As Boolean, ByVal User As String, ByVal Pwd As String) As String
        ' In VB a Nothing string also equals "", so a missing server name also falls back to
        ' localhost.
        If Server = "" Then Server = "localhost"
        ' False selects Windows integrated security; True builds a SQL Server login from User and
        ' Pwd.
        ' The builder quotes each value, so a semicolon or an equals sign stays inside it.
        Dim builder As New SqlConnectionStringBuilder
        builder.DataSource = Server
        builder.InitialCatalog = DatabaseName
        If Auth = False Then
            builder.IntegratedSecurity = True
            builder.PersistSecurityInfo = False
        Else
            builder.Password = Pwd
            builder.PersistSecurityInfo = True
            builder.UserID = User
        End If
        Return builder.ConnectionString
    End Function

    ' operacje na bazie - zwracaja: >=0  = records affected by query (Insert, Update, Delete)
    '                               -2   = query execute error 
    '                               -99  = wrong argument
    Public Shared Function ExecuteQuery(ByVal ConnectionString As String, ByVal SqlQuery As String) As Integer
        Dim cn As New SqlConnection(ConnectionString)
        cn.Open()

        Dim cmd As New SqlCommand(SqlQuery, cn)
        Dim rc As Integer = -1

        Try
            ' ExecuteNonQuery returns -1 for statements other than Insert, Update and Delete, so
            ' callers can get -1 as well as the codes listed above.
            rc = cmd.ExecuteNonQuery()

        Catch ex As Exception
            Dim info As String = "SqlQuery=" & SqlQuery
            ' DbError shows a modal message box, so this call waits until the user closes it; the
            ' exception is not rethrown and the caller gets -2.
            DbError("ADONET: ExecuteQuery", info, ex)
            rc = -2
        Finally
            cmd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try

        Return rc
    End Function

    ' pobiera dane z bazy - zwraca null w przypadku wyjatku
    Public Shared Function GetQuery(ByVal ConnectionString As String, ByVal Query As String, Optional ByVal silent As Boolean = False) As DataTable

        Dim da As New SqlDataAdapter(Query, ConnectionString)
        Dim dt As New DataTable

        Try
            ' Fill leaves an already opened connection open, so the Finally block has to close it.
            da.SelectCommand.Connection.Open()
            da.Fill(dt)
        Catch ex As Exception
            If Not silent Then
                Dim Info As String = "Query=" & Query
                DbError("ADONET: GetQuery", Info, ex)
            End If
            ' Nothing marks failure; DTRowCount returns 0 for it.
            dt = Nothing
        Finally
            da.SelectCommand.Connection.Close()
            da.Dispose()
        End Try

        Return dt
    End Function

    ' wyjscie null/DBNull z bazy
    Public Shared Function CorrectNull(ByVal Value As Object, Optional ByVal CorrectValue As Object = 0) As Object
        If IsNothing(Value) Then Return CorrectValue
        If IsDBNull(Value) Then Return CorrectValue
        ' An empty string is treated like a missing value and replaced by CorrectValue.
        If Value.ToString = "" Then Return CorrectValue
        Return Value
    End Function

    ' liczy rowy danej tabeli dt 
    Public Shared Function DTRowCount(ByRef dt As DataTable) As Integer
        Dim retVal As Integer = 0
        If IsNothing(dt) Then Return retVal
        If IsNothing(dt.Rows) Then Return retVal
        retVal = dt.Rows.Count
        Return retVal
    End Function

    ' case of error
    Private Shared Sub DbError(ByVal source As String, ByVal msg As String, ByRef ex As Exception)
        Dim info As String = "Błąd: " & IIf(IsNothing(ex), "", ex.Message)
        info &= vbCrLf & "w " & source
        info &= vbCrLf & "info: " & msg

        MsgBox(info, MsgBoxStyle.Critical, "ADO.NET error")
    End Sub
End Class
