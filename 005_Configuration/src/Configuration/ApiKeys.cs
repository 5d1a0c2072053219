/*
 * Holds the provider API key as a compile-time constant.
 */
namespace Configuration
{
    public static class ApiKeys
    {
        public const string ProviderApiKey = "<PROVIDER_API_KEY>";
    }
}
