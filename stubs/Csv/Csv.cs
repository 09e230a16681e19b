// A stand-in replacement for the Csv package (not served here; see README.md): the members 006's
// TableTools.ReadCSVFile calls. The parsing is handed on to CsvHelper.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using CsvHelper.Configuration;

namespace Csv
{
    public enum HeaderMode { HeaderPresent, HeaderAbsent }

    public class CsvOptions
    {
        /// <summary>HeaderPresent skips the first line; HeaderAbsent reads every line as data.</summary>
        public HeaderMode HeaderMode { get; set; } = HeaderMode.HeaderPresent;
        public string Separator { get; set; } = ",";
        /// <summary>An index past the line's last column gives "" instead of an error.</summary>
        public bool ReturnEmptyForMissingColumn { get; set; }
    }

    public interface ICsvLine
    {
        int ColumnCount { get; }
        string this[int index] { get; }
    }

    public static class CsvReader
    {
        class Line : ICsvLine
        {
            internal string[] Values; internal bool EmptyForMissing;
            public int ColumnCount => Values.Length;
            public string this[int index] => EmptyForMissing && index >= Values.Length ? "" : Values[index];
        }

        /// <summary>The stream's lines (blank lines skipped), read as the result is enumerated.</summary>
        public static IEnumerable<ICsvLine> ReadFromStream(Stream stream, CsvOptions options = null)
        {
            options = options ?? new CsvOptions();
            var config = new CsvConfiguration(CultureInfo.InvariantCulture)
            {
                Delimiter = options.Separator, HasHeaderRecord = false, BadDataFound = null, MissingFieldFound = null
            };
            using (var parser = new CsvHelper.CsvParser(new StreamReader(stream), config))
            {
                bool skip = options.HeaderMode == HeaderMode.HeaderPresent;
                while (parser.Read())
                {
                    if (skip) { skip = false; continue; }
                    yield return new Line { Values = parser.Record, EmptyForMissing = options.ReturnEmptyForMissingColumn };
                }
            }
        }
    }
}
