// Stand-in for the suite's licence client, whose licence server can't be had here. Like a licence
// server that always refuses, it finds no valid licence: no key, setting or date gets past it.
using System.Collections.Generic;

namespace CloudApiClient
{
    public class LicenseManager
    {
        public LicenseManager(string applicationName, string version, string calritixPath, string tempPath)
        {
        }

        /// <summary>
        /// Asks for the reminder and reports the program's licence and the E-Archiwizator module's
        /// both expired, with 0 days left.
        /// </summary>
        public bool ShouldShowTrayPopup(int daysFull, int daysDemo, int daysEa, ref Dictionary<string, string> values)
        {
            values = new Dictionary<string, string>
            {
                { "IsExpired", bool.TrueString },
                { "DaysToEnd", "0" },
                { "EA-Expired", bool.TrueString },
                { "EA-DaysToEnd", "0" },
            };
            return true;
        }
    }
}
