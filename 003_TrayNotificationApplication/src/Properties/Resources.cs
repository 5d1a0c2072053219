namespace TrayNotificationApplication.Properties
{
    /// <summary>
    /// The program's own resources, embedded in the exe.
    /// </summary>
    internal static class Resources
    {
        /// <summary>
        /// The tray icon (Resources/pro.ico, a blank placeholder).
        /// </summary>
        internal static System.Drawing.Icon pro =>
            new System.Drawing.Icon(typeof(Resources).Assembly.GetManifestResourceStream("TrayNotificationApplication.Resources.pro.ico"));
    }
}
