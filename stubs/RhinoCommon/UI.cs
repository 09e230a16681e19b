// A stand-in for the Rhino host (see README.md): its dialogs and status bar, on the console.
// A dialog prints its question to standard output and reads its answer as one line of standard input.
using System;
using System.Collections;

namespace Rhino.UI
{
    public static class Dialogs
    {
        /// <summary>
        /// Prints the items and reads a line: an item's text or its number (from 1) picks it, an empty
        /// line gives selectedItem, the end of input gives null; any other answer gives null.
        /// </summary>
        public static object ShowListBox(string title, string message, IList items, object selectedItem)
        {
            Console.WriteLine("{0}: {1}", title, message);
            for (int i = 0; i < items.Count; i++) Console.WriteLine("  {0}. {1}", i + 1, items[i]);
            Console.Write("[{0}]: ", selectedItem);
            string line = Console.In.ReadLine();
            if (line == null) return null;
            line = line.Trim();
            if (line.Length == 0) return selectedItem;
            foreach (object item in items)
                if (string.Equals(Convert.ToString(item), line, StringComparison.OrdinalIgnoreCase)) return item;
            return int.TryParse(line, out int n) && n >= 1 && n <= items.Count ? items[n - 1] : null;
        }

        /// <summary>Reads a line: an empty line keeps defaultText. False (text = defaultText) at the end of input.</summary>
        public static bool ShowEditBox(string title, string message, string defaultText, bool multiline, out string text)
        {
            Console.Write("{0}: {1} [{2}]: ", title, message, defaultText);
            string line = Console.In.ReadLine();
            text = string.IsNullOrEmpty(line) ? defaultText : line;
            return line != null;
        }
    }

    /// <summary>The progress meter prints its label; its steps print nothing.</summary>
    public static class StatusBar
    {
        public static int ShowProgressMeter(int lowerLimit, int upperLimit, string label, bool embedLabel, bool showPercentComplete)
        {
            Console.WriteLine("{0} ({1}..{2})", label, lowerLimit, upperLimit);
            return 1;
        }
        public static int UpdateProgressMeter(int position, bool absolute) => 1;
        public static void HideProgressMeter() { }
    }

    public class LocalizeStringPair
    {
        public LocalizeStringPair(string english, string local) { English = english; Local = local; }
        public string English { get; }
        public string Local { get; }
    }
}
