Namespace CalritixLib

    ''' <summary>
    ''' The SQL Server connection settings, kept in the current user's registry.
    ''' </summary>
    Public Class CalritixRegistry

        ''' <summary>
        ''' Kept under HKEY_CURRENT_USER, so each Windows user has separate settings. GetSettings
        ''' reads this key and SaveSettings writes it.
        ''' </summary>
        Private Const SettingsKey As String = "Software\Calritix\SqlServer"

        Public Structure structSettings
            Dim ServerName As String
            Dim CommonDbName As String
            ''' <summary>
            ''' 0 is Windows integrated security, any other value a SQL Server login.
            ''' </summary>
            Dim Authorization As Integer
            Dim Login As String
            Dim Password As String
        End Structure

        ''' <summary>
        ''' A value never stored reads as empty or 0, but CommonDbName then keeps CalritixCommon.
        ''' </summary>
        Public Shared Function GetSettings() As structSettings
            Dim settings As New structSettings
            ' OpenSubKey opens the key read-only and returns Nothing when it does not exist yet.
            ' ReadValue then gives every default, so a first run has an empty server and
            ' Authorization 0.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsKey)
                settings.ServerName = ReadValue(key, "ServerName", "")
                settings.CommonDbName = ReadValue(key, "CommonDbName", "CalritixCommon")
                ' The value comes back as an Object. Because SaveSettings writes it as a DWord, it
                ' reads back as an Integer.
                settings.Authorization = ReadValue(key, "Authorization", 0)
                settings.Login = ReadValue(key, "Login", "")
                settings.Password = ReadValue(key, "Password", "")
            End Using
            Return settings
        End Function

        Public Shared Sub SaveSettings(ByVal settings As structSettings)
            ' CreateSubKey opens the key for writing, or creates it first. Each string field must
            ' be non-Nothing, because RegistryKey.SetValue rejects a null value.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsKey)
                key.SetValue("ServerName", settings.ServerName)
                key.SetValue("CommonDbName", settings.CommonDbName)
                ' Written explicitly as a DWord so that GetSettings reads back an Integer rather
                ' than a string.
                key.SetValue("Authorization", settings.Authorization, Microsoft.Win32.RegistryValueKind.DWord)
                key.SetValue("Login", settings.Login)
                key.SetValue("Password", settings.Password)
            End Using
        End Sub

        ''' <summary>
        ''' A missing key gives the default. For an existing key, GetValue returns the default when
        ''' the value name is absent.
        ''' </summary>
        Private Shared Function ReadValue(ByVal key As Microsoft.Win32.RegistryKey, ByVal name As String, ByVal defaultValue As Object) As Object
            If IsNothing(key) Then Return defaultValue
            Return key.GetValue(name, defaultValue)
        End Function
    End Class
End Namespace
