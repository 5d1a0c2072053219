using System;

namespace Configuration
{
    /// <summary>
    /// Settings shared by the desktop client; a change to a const here only reaches code that is
    /// compiled against it again.
    /// </summary>
    public class ClientAppSettings
    {
        /// <summary>
        /// Adres API w chmurze
        /// </summary>
        public const string ApiUrl = "https://api.service.example:8089/api";
        /// <summary>
        /// Set once, when the class is first touched, in round-trip "O" format; it marks the start
        /// of this process's session, not the time it is read.
        /// </summary>
        public static string SessionStart = DateTime.UtcNow.ToString("O");

        /// <summary>
        /// Adres strony www
        /// </summary>
        public const string WebUrl = "https://client.service.example";

        // Ścieżka:  Computer\HKEY_LOCAL_MACHINE\RalvenixAccessCode
        /// <summary>
        /// Klucz wskazujący na katalog główny rejestru Windows'a.
        /// </summary>
        private const string UserRoot = "HKEY_LOCAL_MACHINE";

        /// <summary>
        /// Klucz wskazujący na key pw rejestrze Windows'a.
        /// </summary>
        private const string Subkey = "RalvenixAccessCode";

        /// <summary>
        /// Key zawierająca się w lokalizacji HKEY_LOCAL_MACHINE - używana przez program.
        /// </summary>
        public const string RegistryKeyName = UserRoot + "\\" + Subkey;

        /// <summary>
        /// Wersja programu do połączeń z Cloudem
        /// </summary>
        public const string ConnectorVersion = "1.0.11";

        /// <summary>
        /// Klucz instrumentacyjny do Applicaiton Insights
        /// </summary>
        public const string AiInstrumentationKey = "<ai-instrumentation-key>";

        /// <summary>
        /// Informacja o terminie klienta po tylu dniach powiadamiany jest o tym by wykonać skan i zmiany wyslać przez aplikację.
        /// </summary>
        public const string EndingArchiverLicenseNotificationDays = "30,21,14,7,5,4,3,2,1,0";

        /// <summary>
        /// Adres do kupienia bądź do przedłużenia licencji e-archiwizatora.
        /// </summary>
        public const string UrlToBuy = "http://www.service.example/cennik-glowny";

        /// <summary>
        /// Informacja o terminie licencji klienta jego archiwizator wykrył wygasające jego licencje.
        /// </summary>
        public const string ExpiredArchiverLicenseNotificationLength = "30";

        /// <summary>
        /// Jeżeli licencja klientowi ma pozostać nie mniej niz tyle
        /// a w datach wyzej jak wygasi to zrób pełny kontakt z serwerem
        /// w przeciwnym razie nie rób połączenia.
        /// </summary>
        public const int DoOnlineCheckIfLicenseExpiresIn = 30;
    }
}
