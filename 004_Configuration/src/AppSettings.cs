/*
 * Holds compile-time constants for sending mail over SMTP and the names of Azure storage
 * containers. The port is stored as a string, so callers must convert it before use.
 */
namespace Configuration
{
    public class AppSettings
    {
        public const string SmtpHostAddress = "smtp.mail.example";
        public const string SmtpHostPort = "587";
        public const string SmtpHostCredentialEmail = "activation@service.example";
        public const string SmtpHostCredentialPassword = "<smtp-password>";
        public const string SenderEmailAddress = "activation@service.example";
        public const string SenderDisplayName = "Sample Vendor";

        // Azure
        public const string ContainerName = "storage";
        public const string LicenseSchemaContainerName = "licences";
        public const string ImagesInApplicationMessagesContainerName = "images";
    }
}
