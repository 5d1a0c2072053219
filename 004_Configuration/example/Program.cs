using System;
using Configuration;

namespace ConfigurationExample
{
    /// <summary>
    /// Prints the desktop programs with their launch target, launch argument and installed version.
    /// </summary>
    internal static class Program
    {
        private static void Main()
        {
            Console.OutputEncoding = new System.Text.UTF8Encoding(false);
            foreach (var program in DesktopProgramsSettings.ProgramNames)
            {
                DesktopProgramsSettings.ProgramArgs.TryGetValue(program.Key, out var arg);
                DesktopProgramsSettings.ProductVersion.TryGetValue(program.Value, out var version);
                Console.WriteLine($"{program.Key}: {program.Value} argument \"{arg ?? "(brak)"}\" wersja {version ?? "(brak)"}");
            }
        }
    }
}
