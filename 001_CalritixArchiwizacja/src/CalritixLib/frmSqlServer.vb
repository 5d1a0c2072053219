Namespace CalritixLib

    ''' <summary>
    ''' Enters the SQL Server connection settings. OK stores them only once the server answers and
    ''' holds the common database; Cancel stores nothing.
    ''' </summary>
    Public Class frmSqlServer

        ''' <summary>
        ''' Holds the whole loaded structure, so CommonDbName, which the dialog never edits, is
        ''' saved back unchanged.
        ''' </summary>
        Private _settings As CalritixRegistry.structSettings

        Public Sub New()
            InitializeComponent()
            _settings = CalritixRegistry.GetSettings()
            txtServer.Text = _settings.ServerName
            ' Authorization 0 selects index 0. Any other value selects index 1, so a stored 5 is
            ' shown as a SQL login and saved back as 1 on OK.
            cmbAuthorization.SelectedIndex = IIf(_settings.Authorization = 0, 0, 1)
            txtLogin.Text = _settings.Login
            txtPassword.Text = _settings.Password
        End Sub

        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
            ' The typed values are tested before anything is stored, and the combo's index is
            ' passed as the authorization value.
            Dim test As New TestServerLogic(txtServer.Text, cmbAuthorization.SelectedIndex, txtLogin.Text, txtPassword.Text)
            ' On either failure result a message is shown, DialogResult stays unset and the
            ' registry is untouched, so the user can correct the fields and press OK again.
            Select Case test.TestServer()
                Case TestServerLogic.TestServerResult.ConnectionFailure
                    MsgBox("Nie można połączyć się z serwerem " & txtServer.Text & ".", MsgBoxStyle.Critical, Text)
                Case TestServerLogic.TestServerResult.ConnectionOKBazaFailure
                    ' The message names Zmienne.CalritixCommonDatabaseName, not the CommonDbName
                    ' loaded into _settings.
                    MsgBox("Połączono z serwerem " & txtServer.Text & ", ale nie ma na nim bazy " & Zmienne.CalritixCommonDatabaseName & ".", MsgBoxStyle.Exclamation, Text)
                Case TestServerLogic.TestServerResult.ConnectionOKBazaOk
                    _settings.ServerName = txtServer.Text
                    _settings.Authorization = cmbAuthorization.SelectedIndex
                    _settings.Login = txtLogin.Text
                    _settings.Password = txtPassword.Text
                    CalritixRegistry.SaveSettings(_settings)
                    ' Setting DialogResult closes a form shown with ShowDialog and returns OK to
                    ' its caller.
                    DialogResult = DialogResult.OK
            End Select
        End Sub
    End Class
End Namespace
