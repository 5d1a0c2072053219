/*
 * Checks the license status of desktop programs named on the command line and shows the ones to
 * report in one tray balloon. Main reads name and argument pairs and passes each pair to
 * CheckApplicationStatus, which asks LicenseManager and yields statuses. A message loop keeps the
 * tray icon alive until CloseApplication, called from the popup or the tray menu, brings the
 * shared popup count to zero or below.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using CloudApiClient;
using Hardcodet.Wpf.TaskbarNotification;
using NLog;
using TrayNotificationApplication.Command;
using Application = System.Windows.Forms.Application;
using Color = System.Drawing.Color;

namespace TrayNotificationApplication
{
    internal static class Program
    {
        private static readonly Logger CurrentLogger = LogManager.GetCurrentClassLogger();
        private static TaskbarIcon _notifyIcon;
        /// <summary>
        /// Count of open balloons: ShowPopup raises it, and each CloseApplication call lowers it.
        /// </summary>
        private static int _activePopups;

        /// <summary>
        /// A missing or empty setting gives defaultValue, and any other text goes to int.Parse, so
        /// a non-numeric value throws.
        /// </summary>
        private static int ExtractAppSettings(string name, int defaultValue)
        {
            if (string.IsNullOrEmpty(ConfigurationManager.AppSettings[name])) return defaultValue;


            return int.Parse(ConfigurationManager.AppSettings[name]);
        }

        [STAThread]
        private static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            var args = Environment.GetCommandLineArgs();
            CurrentLogger.Debug("Running application with args: " + args.Aggregate((x, y) => x + ", " + y));
            // Index 0 is the executable path, so valid input is that path plus one or more name
            // and argument pairs. Any other count returns before the icon exists.
            if (args.Length % 2 == 0 || args.Length == 1) return;

            var daysFull = ExtractAppSettings("days", 30);
            var daysDemo = ExtractAppSettings("daysDemo", 60);
            var daysEa = ExtractAppSettings("daysEa", 30);


            _notifyIcon = NotifyIcon();

            var result = new List<ApplicationStatus>();
            // Each pass reads a pair: args[i] is the name, args[i += 1] is its argument, and the
            // loop step then moves to the next name. With exe A -x B -y, passes run at i = 1 and i
            // = 3.
            for (int i = 1; i < args.Length; i++)
            {
                CurrentLogger.Debug($"Checking: {args[i]}, {args[i + 1]} - days: {daysFull}, daysDemo: {daysDemo}, daysEa: {daysEa}");
                // Only the first status for each ApplicationName is kept, so a module entry
                // reported by several programs appears once.
                foreach (var status in CheckApplicationStatus(args[i], args[i += 1], daysFull, daysDemo, daysEa))
                    if (status != null && !result.Any(st => st.ApplicationName == status.ApplicationName))
                        result.Add(status);
            }

            CurrentLogger.Debug($"Checked all.");
            if (result.Count > 0)
                ShowPopup(result);

            // Runs the loop with no main window until Application.Exit. If no popup was shown,
            // only the tray menu ends it.
            Application.Run();
        }

        public static void CloseApplication()
        {
            CurrentLogger.Debug("Closing...");

            // Close the taskbar icon and free resources
            _activePopups--;
            // The icon stays while other popups remain open.
            if (_activePopups > 0)
                return;
            _notifyIcon.ContextMenu = null;
            _notifyIcon.CloseBalloon();
            _notifyIcon.Dispose();
            CurrentLogger.Debug("Application.Exit...");
            Application.Exit();
        }


        /// <summary>
        /// Iterator: nothing runs until Main enumerates it. Yields at most two statuses: the module
        /// entry, then the program's own entry. A null version yields nothing.
        /// </summary>
        private static IEnumerable<ApplicationStatus> CheckApplicationStatus(string applicationName, string runArg, int daysFull, int daysDemo, int daysEa)
        {
            var version = ClientConfiguration.DesktopProgramsSettings.ProductVersion[ClientConfiguration.DesktopProgramsSettings.ProgramNames[applicationName]];
            if (version == null)
            {
                CurrentLogger.Debug("Application not installed! Exiting.");
                yield break;
            }

            CurrentLogger.Debug($"CheckApplicationStatus: {applicationName}, {version}, {ClientConfiguration.DesktopProgramsSettings.CalritixPath}, {ClientConfiguration.DesktopProgramsSettings.CloudArchiverTempPath}");
            var licenseManager = new LicenseManager(applicationName, version, ClientConfiguration.DesktopProgramsSettings.CalritixPath, ClientConfiguration.DesktopProgramsSettings.CloudArchiverTempPath);
            Dictionary<string, string> valuesDict = null;
            // valuesDict starts null and is filled through the ref parameter. The checks below
            // allow for it staying null.
            var shouldShowPopup = licenseManager.ShouldShowTrayPopup(daysFull, daysDemo, daysEa, ref valuesDict);
            CurrentLogger.Debug($"ShouldShowTrayPopup: {shouldShowPopup}");
            // DefaultIfEmpty keeps Aggregate from throwing on an empty dictionary.
            CurrentLogger.Debug("CloudDict: " + (valuesDict?.DefaultIfEmpty().Select(x => x.Key + "=>" + x.Value).Aggregate((x, y) => x + "," + y)));

            if (valuesDict != null)
            {
                // A missing key gives a default pair whose null Value fails TryParse, so no module
                // entry is made. This part does not depend on shouldShowPopup.
                var expirationValue = valuesDict.FirstOrDefault(x => x.Key == "EA-Expired");
                if (bool.TryParse(expirationValue.Value, out var expired))
                {
                    var daysToEndValue = valuesDict.FirstOrDefault(x => x.Key == "EA-DaysToEnd");
                    if (int.TryParse(daysToEndValue.Value, out var daysToEnd))
                    {
                        // Popup turns "-0" into an empty argument before starting the program.
                        yield return new ApplicationStatus
                        {
                            ApplicationName = "E-Archiwizator PRO",
                            IsExpired = expired,
                            DaysToEnd = daysToEnd,
                            RunArg = "-0",
                            IsModule = true
                        };
                    }
                }
            }
            
            // The program's own entry needs the license check's approval and both values to parse.
            if (valuesDict != null && shouldShowPopup && valuesDict.ContainsKey("DaysToEnd") && valuesDict.ContainsKey("IsExpired"))
            {
                CurrentLogger.Debug($"Inside if");
                if (int.TryParse(valuesDict["DaysToEnd"], out int daysToEnd)
                    && bool.TryParse(valuesDict["IsExpired"], out bool expired))
                {
                    CurrentLogger.Debug($"Popup: {valuesDict["DaysToEnd"]} - {daysToEnd}, {valuesDict["IsExpired"]} - {expired}");
                    yield return new ApplicationStatus
                    {
                        ApplicationName = applicationName,
                        IsExpired = expired,
                        DaysToEnd = daysToEnd,
                        RunArg = runArg
                    };
                }
            }
        }

        private static TaskbarIcon NotifyIcon()
        {
            return new TaskbarIcon
            {
                Icon = Properties.Resources.pro,
                Visibility = Visibility.Visible,
                ContextMenu = GenerateContextMenu()
            };
        }

        private static void ShowPopup(List<ApplicationStatus> statuses)
        {
            _notifyIcon.ShowCustomBalloon(new TrayNotificationApplication.Popup(statuses), PopupAnimation.Slide, null /* default uptime */);
            // The Popup's close path calls CloseApplication, which balances this increment.
            _activePopups++;
        }

        private static ContextMenu GenerateContextMenu()
        {
            var contextMenu = new ContextMenu();
            var menuItemClose = new MenuItem
            {
                Header = "Zamknij",
                Command = new UICommand(CloseApplication)
            };
            contextMenu.Items.Add(menuItemClose);

            return contextMenu;
        }
    }
}
