/*
 * One program's license result: expired flag, days left, launch argument and a module flag.
 */
namespace TrayNotificationApplication
{
    public class ApplicationStatus
    {
        public string ApplicationName { get; set; }
        public string RunArg { get; set; }
        public bool IsExpired { get; set; }
        public int DaysToEnd { get; set; }
        public bool IsModule { get; set; }
    }
}
