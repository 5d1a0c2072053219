/*
 * Picks the Polish singular day word for 1 and the plural otherwise.
 */
namespace TrayNotificationApplication
{
    internal static class IntExtensions
    {
        public static string ToDays(this int value)
        {
            return value == 1 ? "dzień" : "dni";
        }
    }
}
