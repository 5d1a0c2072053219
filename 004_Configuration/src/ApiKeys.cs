namespace Configuration
{
	/// <summary>
	/// Keys sent with requests to the cloud services. The comments below mark the first two as not
	/// for app store builds.
	/// </summary>
	public static class ApiKeys
    {
        /// <summary>
        /// Klucz używany przez serwis PROVIDERA w CLOUDZIE. KLUCZ WRAZLIWY - NIE PUSZCZAC DO SKLEPOW APLIKACJI
        /// </summary>
        public const string ProviderApiKey = "<provider-api-key>";
        /// <summary>
        /// Używany przy API. KLUCZ WRAZLIWY - NIE PUSZCZAC DO SKLEPOW APLIKACJI
        /// </summary>
        public const string WebApiKey = "<web-api-key>";
        /// <summary>
        /// A separate key kept for testing.
        /// </summary>
        public const string TesterApiKey = "<tester-api-key>";
    }
}
