/*
 * Holds compile-time connection strings for the database and the Azure Storage account, each
 * written as semicolon-separated key=value pairs.
 */
namespace Configuration
{
    public class ConnectionStrings
    {
        public const string DatabaseContext = "Data Source=db.service.example;Initial Catalog=cloud_prod;User ID=appuser;Password=<db-password>";
        public const string AzureStorage = "DefaultEndpointsProtocol=https;AccountName=<storage-account>;AccountKey=<storage-account-key>;EndpointSuffix=core.windows.net";
    }
}
