/*
 * Holds fixed service addresses, the connector version, license-notification settings and a
 * registry key name as constants, plus the UTC time at which the session started.
 */
using Microsoft.Win32;
using System;


namespace Configuration
{
    public class ClientAppSettings
    {
        public const string ApiUrl = "https://api2.calritix.example/api";
        public const string WebUrl = "https://klient.calritix.example";
        /// <summary>
        /// Captured once at type initialization as a round-trip ("O") ISO 8601 string, not on each
        /// read.
        /// </summary>
        public static string SessionStart = DateTime.UtcNow.ToString("O");
        private const string UserRoot = "HKEY_LOCAL_MACHINE";
        private const string Subkey = "DgcsAccessCode";
        public const string RegistryKeyName = UserRoot + "\\" + Subkey;

        public const string ConnectorVersion = "1.0.11";
        public const string AiInstrumentationKey = "<INSTRUMENTATION_KEY>";
        public const string EndingArchiverLicenseNotificationDays = "30,21,14,7,5,4,3,2,1,0";
        public const string UrlToBuy = "http://www.calritix.example/cennik-glowny";
        public const string ExpiredArchiverLicenseNotificationLength = "30";
        public const int DoOnlineCheckIfLicenseExpiresIn = 30;
    }
}
