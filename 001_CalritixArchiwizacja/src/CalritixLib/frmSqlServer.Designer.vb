Namespace CalritixLib

    Partial Class frmSqlServer
        Inherits System.Windows.Forms.Form

        Private Sub InitializeComponent()
            Me.lblServer = New System.Windows.Forms.Label()
            Me.txtServer = New System.Windows.Forms.TextBox()
            Me.lblAuthorization = New System.Windows.Forms.Label()
            Me.cmbAuthorization = New System.Windows.Forms.ComboBox()
            Me.lblLogin = New System.Windows.Forms.Label()
            Me.txtLogin = New System.Windows.Forms.TextBox()
            Me.lblPassword = New System.Windows.Forms.Label()
            Me.txtPassword = New System.Windows.Forms.TextBox()
            Me.btnOK = New System.Windows.Forms.Button()
            Me.btnCancel = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'lblServer
            '
            Me.lblServer.Location = New System.Drawing.Point(12, 15)
            Me.lblServer.Name = "lblServer"
            Me.lblServer.Size = New System.Drawing.Size(90, 20)
            Me.lblServer.Text = "Serwer:"
            '
            'txtServer
            '
            Me.txtServer.Location = New System.Drawing.Point(108, 12)
            Me.txtServer.Name = "txtServer"
            Me.txtServer.Size = New System.Drawing.Size(200, 20)
            Me.txtServer.TabIndex = 0
            '
            'lblAuthorization
            '
            Me.lblAuthorization.Location = New System.Drawing.Point(12, 41)
            Me.lblAuthorization.Name = "lblAuthorization"
            Me.lblAuthorization.Size = New System.Drawing.Size(90, 20)
            Me.lblAuthorization.Text = "Autoryzacja:"
            '
            'cmbAuthorization
            '
            Me.cmbAuthorization.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.cmbAuthorization.Items.AddRange(New Object() {"Windows", "SQL Server"})
            Me.cmbAuthorization.Location = New System.Drawing.Point(108, 38)
            Me.cmbAuthorization.Name = "cmbAuthorization"
            Me.cmbAuthorization.Size = New System.Drawing.Size(200, 21)
            Me.cmbAuthorization.TabIndex = 1
            '
            'lblLogin
            '
            Me.lblLogin.Location = New System.Drawing.Point(12, 68)
            Me.lblLogin.Name = "lblLogin"
            Me.lblLogin.Size = New System.Drawing.Size(90, 20)
            Me.lblLogin.Text = "Użytkownik:"
            '
            'txtLogin
            '
            Me.txtLogin.Location = New System.Drawing.Point(108, 65)
            Me.txtLogin.Name = "txtLogin"
            Me.txtLogin.Size = New System.Drawing.Size(200, 20)
            Me.txtLogin.TabIndex = 2
            '
            'lblPassword
            '
            Me.lblPassword.Location = New System.Drawing.Point(12, 94)
            Me.lblPassword.Name = "lblPassword"
            Me.lblPassword.Size = New System.Drawing.Size(90, 20)
            Me.lblPassword.Text = "Hasło:"
            '
            'txtPassword
            '
            Me.txtPassword.Location = New System.Drawing.Point(108, 91)
            Me.txtPassword.Name = "txtPassword"
            Me.txtPassword.Size = New System.Drawing.Size(200, 20)
            Me.txtPassword.TabIndex = 3
            Me.txtPassword.UseSystemPasswordChar = True
            '
            'btnOK
            '
            Me.btnOK.Location = New System.Drawing.Point(152, 125)
            Me.btnOK.Name = "btnOK"
            Me.btnOK.Size = New System.Drawing.Size(75, 23)
            Me.btnOK.TabIndex = 4
            Me.btnOK.Text = "OK"
            '
            'btnCancel
            '
            Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btnCancel.Location = New System.Drawing.Point(233, 125)
            Me.btnCancel.Name = "btnCancel"
            Me.btnCancel.Size = New System.Drawing.Size(75, 23)
            Me.btnCancel.TabIndex = 5
            Me.btnCancel.Text = "Anuluj"
            '
            'frmSqlServer
            '
            Me.AcceptButton = Me.btnOK
            Me.CancelButton = Me.btnCancel
            Me.ClientSize = New System.Drawing.Size(320, 160)
            Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblServer, Me.txtServer, Me.lblAuthorization, Me.cmbAuthorization, Me.lblLogin, Me.txtLogin, Me.lblPassword, Me.txtPassword, Me.btnOK, Me.btnCancel})
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "frmSqlServer"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Serwer SQL"
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub

        Friend WithEvents lblServer As System.Windows.Forms.Label
        Friend WithEvents txtServer As System.Windows.Forms.TextBox
        Friend WithEvents lblAuthorization As System.Windows.Forms.Label
        Friend WithEvents cmbAuthorization As System.Windows.Forms.ComboBox
        Friend WithEvents lblLogin As System.Windows.Forms.Label
        Friend WithEvents txtLogin As System.Windows.Forms.TextBox
        Friend WithEvents lblPassword As System.Windows.Forms.Label
        Friend WithEvents txtPassword As System.Windows.Forms.TextBox
        Friend WithEvents btnOK As System.Windows.Forms.Button
        Friend WithEvents btnCancel As System.Windows.Forms.Button
    End Class
End Namespace
