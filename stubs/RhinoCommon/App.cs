// A stand-in for the Rhino host (see README.md): the application side (messages, settings, units,
// commands, plug-ins, file options, main window). Only what 003, 006, their tests and examples call.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Rhino
{
    /// <summary>Rhino's command line is the console: messages go to standard output.</summary>
    public static class RhinoApp
    {
        public static void Write(string message) => Console.Write(message);
        public static void Write(string format, params object[] args) => Console.Write(format, args);
        public static void WriteLine() => Console.WriteLine();
        public static void WriteLine(string message) => Console.WriteLine(message);
        public static void WriteLine(string format, params object[] args) => Console.WriteLine(format, args);
        /// <summary>The host would pump its window messages here; the stand-in has none.</summary>
        public static void Wait() { }
    }

    public static class ApplicationSettings
    {
        public static class AppearanceSettings
        {
            /// <summary>English (United States).</summary>
            public static int LanguageIdentifier { get; set; } = 1033;
            public static Color SelectedObjectColor { get; set; } = Color.Yellow;
        }

        /// <summary>Command aliases, in memory, names compared without case.</summary>
        public static class CommandAliasList
        {
            static readonly Dictionary<string, string> aliases = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public static bool IsAlias(string alias) => aliases.ContainsKey(alias);
            public static bool Add(string alias, string macro)
            {
                if (string.IsNullOrEmpty(alias) || aliases.ContainsKey(alias)) return false;
                aliases[alias] = macro;
                return true;
            }
            public static bool SetMacro(string alias, string macro)
            {
                if (!aliases.ContainsKey(alias)) return false;
                aliases[alias] = macro;
                return true;
            }
            public static string GetMacro(string alias) => aliases.TryGetValue(alias, out var m) ? m : null;
        }
    }

    public enum UnitSystem
    {
        None, Millimeters, Centimeters, Decimeters, Meters, Dekameters, Hectometers, Kilometers, Inches, Feet, Yards
    }
}

namespace Rhino.Commands
{
    public enum Result { Success, Cancel, Nothing, Failure }

    /// <summary>A command registers itself when made; its plug-in is the one of its assembly.</summary>
    public abstract class Command
    {
        internal static readonly List<Command> All = new List<Command>();
        protected Command() { lock (All) All.Add(this); }
        public abstract string EnglishName { get; }
    }
}

namespace Rhino.PlugIns
{
    public abstract class PlugIn
    {
        /// <summary>The commands made so far whose class is in this plug-in's assembly.</summary>
        public Commands.Command[] GetCommands()
        {
            lock (Commands.Command.All)
                return Commands.Command.All.Where(c => c.GetType().Assembly == GetType().Assembly).ToArray();
        }
    }
}

namespace Rhino.FileIO
{
    public class FileWriteOptions
    {
        public bool WriteUserData { get; set; }
        public bool IncludePreviewImage { get; set; }
        public bool UpdateDocumentPath { get; set; }
    }
}

namespace RhinoWindows
{
    public static class RhinoWinApp
    {
        /// <summary>The stand-in has no main window.</summary>
        public static System.Windows.Forms.IWin32Window MainWindow => null;
    }
}
