/*
 * Resolves the install and data folders of the desktop programs, and maps each product's display
 * name to the executable or address that opens it and the command-line switch that selects it. The
 * path properties are rebuilt from system special folders on every read, while the three
 * dictionaries are filled once, when the class is first used.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Collections.Generic;

namespace ClientConfiguration
{
    public sealed class DesktopProgramsSettings
    {
        public static string CommonApplicationData
        {
            get { return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData); }
        }

        public static string ProgramFiles
        {
            get
            {
                return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
            }
        }

        /// <summary>
        /// Special-folder paths come back without a trailing separator, hence the leading
        /// backslash; this path ends with a separator so subfolders can be appended directly, as
        /// the next property does.
        /// </summary>
        public static string CalritixPath { get { return CommonApplicationData + "\\CalritixPro\\"; } }
        public static string CloudArchiverTempPath { get { return CalritixPath + "Archiwum\\"; } }

        public static string MagazynMainApplicationExePath { get { return ProgramFiles + "\\CalritixPRO\\MagazynApplication.exe"; } }
        public static string KsiegaMainApplicationExePath { get { return ProgramFiles + "\\CalritixPRO\\KsiegaApplication.exe"; } }
        public static string KadryMainApplicationExePath { get { return ProgramFiles + "\\CalritixPRO\\KadryApplication.exe"; } }

        /// <summary>
        /// Maps display names to launch targets; several names share one executable and are told
        /// apart by ProgramArgs, so "Fakturowanie PRO" runs the Magazyn executable with "-f". The
        /// last entry is a web address and has no ProgramArgs entry.
        /// </summary>
        public static Dictionary<string, string> ProgramNames = new Dictionary<string, string> {
            {"Księga PRO",  KsiegaMainApplicationExePath},
            {"Kadry, Płace i ZUS PRO",  KadryMainApplicationExePath},
            { "Księga PRO PLUS",  KsiegaMainApplicationExePath }, 
            { "Magazyn i Faktury PRO PLUS",MagazynMainApplicationExePath },
            {"Magazyn i Faktury PRO",  MagazynMainApplicationExePath },
            {"Fakturowanie PRO",  MagazynMainApplicationExePath },
            {"Fakturowanie PRO PLUS", MagazynMainApplicationExePath },

            {"E-Archiwizator PRO", "https://www.calritix.example/E_Archiwizator_PRO" },
        };

        /// <summary>
        /// Keyed by executable path; each version is read once at type initialization, so a value
        /// stays null if the file was absent then, even if it is installed later.
        /// </summary>
        public static Dictionary<string, string> ProductVersion = new Dictionary<string, string>
            {
                { MagazynMainApplicationExePath, File.Exists(MagazynMainApplicationExePath) ? FileVersionInfo.GetVersionInfo(MagazynMainApplicationExePath).FileVersion : null },
                { KsiegaMainApplicationExePath, File.Exists(KsiegaMainApplicationExePath) ? FileVersionInfo.GetVersionInfo(KsiegaMainApplicationExePath).FileVersion : null },
                { KadryMainApplicationExePath, File.Exists(KadryMainApplicationExePath) ? FileVersionInfo.GetVersionInfo(KadryMainApplicationExePath).FileVersion : null },
            };

        /// <summary>
        /// An empty string means the program is launched with no switch.
        /// </summary>
        public static Dictionary<string, string> ProgramArgs = new Dictionary<string, string> {
            {"Księga PRO",  "" },
            {"Kadry, Płace i ZUS PRO",  "" },
            {"Księga PRO PLUS",  "-kp" },
            {"Magazyn i Faktury PRO PLUS",  "-mp" },
            {"Magazyn i Faktury PRO",  "" },
            {"Fakturowanie PRO",  "-f" },
            {"Fakturowanie PRO PLUS", "-fp" },
        };
    }
}
