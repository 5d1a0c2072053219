''' <summary>
''' Reads the firmy table in the common database, both to list companies and to map a company name
''' plus database type to the name of that company's database.
''' </summary>
Class FirmyLogic
    Inherits BaseLogic

    Public Sub New()
        MyBase.New(Zmienne.DBServerName, Zmienne.CalritixCommonDatabaseName)
    End Sub

    Public Function getFirmyDT() As DataTable
        Dim sSql As String = "select * from firmy"
        Dim dt As DataTable = ADONET.GetQuery(ConnectionString, sSql, True)
        Return dt
    End Function

    Public Function getDbName(ByVal companyDatabaseName As String, ByVal databaseType As CloudInterface.eDatabaseType) As String
        ' The common database is answered from settings without a query. Every other type selects
        ' one column chosen by type, matched on nazwa; an unknown type, a missing row or a null
        ' value gives an empty string. The result is trimmed.
        If databaseType = CloudInterface.eDatabaseType.eCalritixCommon Then Return Zmienne.CalritixCommonDatabaseName
        Dim rc As String = ""
        Dim sKol As String = ""
        Select Case databaseType
            Case CloudInterface.eDatabaseType.eFirma
                sKol = "baza_firma"
            Case CloudInterface.eDatabaseType.eKadry
                sKol = "baza_kadry"
            Case CloudInterface.eDatabaseType.eKsiega
                sKol = "baza_kpir"
            Case CloudInterface.eDatabaseType.eMagazyn
                sKol = "baza_magazyn"
        End Select
        If sKol <> "" Then
            Dim sSql As String = "select " & sKol & " from firmy where nazwa='" & Replace(companyDatabaseName, "'", "''") & "'"
            Dim dt As DataTable = ADONET.GetQuery(ConnectionString, sSql, True)
            If ADONET.DTRowCount(dt) > 0 Then
                rc = ADONET.CorrectNull(dt.Rows(0)(sKol), "")
            End If
        End If

        Return rc.ToString.Trim
    End Function

End Class
