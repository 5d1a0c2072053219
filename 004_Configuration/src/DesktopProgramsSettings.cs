/*
 * Builds Windows paths to installed desktop programs from the machine's common application data
 * and Program Files folders. It also maps product display names to an executable path or web
 * address, and to a launch argument. The path properties are recomputed on every read. The three
 * dictionaries are filled once, when the class is first used, so the version data reflects what
 * was on disk at that moment.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace Configuration
{
    public sealed class DesktopProgramsSettings
    {
        public static string CommonApplicationData => Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        public static string ProgramFiles => Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
        /// <summary>
        /// The special-folder path has no trailing separator, hence the leading backslash; the
        /// trailing one lets CloudArchiverTempPath append directly, e.g. C:\ProgramData gives
        /// C:\ProgramData\CalritixPro\Archiwum\.
        /// </summary>
        public static string CalritixPath => CommonApplicationData + @"\CalritixPro\";
        public static string CloudArchiverTempPath => CalritixPath + @"Archiwum\";
        public static string MagazynMainApplicationExePath => ProgramFiles + @"\CalritixPRO\MagazynApplication.exe";
        public static string KsiegaMainApplicationExePath => ProgramFiles + @"\CalritixPRO\KsiegaApplication.exe";
        public static string KadryMainApplicationExePath => ProgramFiles + @"\CalritixPRO\KadryApplication.exe";

        /// <summary>
        /// Several product names share one executable, and the last entry is a web address rather
        /// than a file path.
        /// </summary>
        public static Dictionary<string, string> ProgramNames = new Dictionary<string, string>
        {
            {"Księga PRO", KsiegaMainApplicationExePath },
            {"Kadry, Płace i ZUS PRO", KadryMainApplicationExePath },
            {"Księga PRO PLUS", KsiegaMainApplicationExePath },

            {"Magazyn i Faktury PRO PLUS", MagazynMainApplicationExePath },
            {"Magazyn i Faktury PRO", MagazynMainApplicationExePath },
            {"Fakturowanie PRO", MagazynMainApplicationExePath },
            {"Fakturowanie PRO PLUS", MagazynMainApplicationExePath },
            {"E-Archiwizator PRO", "https://www.service.example/E_Archiwizator_PRO" },
        };

        /// <summary>
        /// Keyed by executable path; a value is null if that file was missing when the class was
        /// initialized.
        /// </summary>
        public static Dictionary<string, string> ProductVersion = new Dictionary<string, string>
        {
            {MagazynMainApplicationExePath, File.Exists(MagazynMainApplicationExePath) ? FileVersionInfo.GetVersionInfo(MagazynMainApplicationExePath).FileVersion : null },
            {KsiegaMainApplicationExePath, File.Exists(KsiegaMainApplicationExePath) ? FileVersionInfo.GetVersionInfo(KsiegaMainApplicationExePath).FileVersion : null},
            {KadryMainApplicationExePath, File.Exists(KadryMainApplicationExePath) ? FileVersionInfo.GetVersionInfo(KadryMainApplicationExePath).FileVersion : null },
        };

        /// <summary>
        /// An empty string means the program starts with no argument; E-Archiwizator PRO has no
        /// entry here, so indexing it throws KeyNotFoundException.
        /// </summary>
        public static Dictionary<string, string> ProgramArgs = new Dictionary<string, string>
        {
            {"Księga PRO", ""},
            {"Kadry, Płace i ZUS PRO", ""},
            {"Księga PRO PLUS", "-kp"},

            {"Magazyn i Faktury PRO PLUS", "-mp"},
            {"Magazyn i Faktury PRO", ""},
            {"Fakturowanie PRO", "-f"},
            {"Fakturowanie PRO PLUS", "-fp"},
        };
    }
}
