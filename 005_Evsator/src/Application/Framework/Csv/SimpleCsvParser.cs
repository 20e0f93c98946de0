using System;
using System.Collections.Generic;
using System.Text;
using System.IO;

namespace Evsator.Application.Framework.Csv
{
    /// <summary>
    /// Minimal CSV reader. It supports quoting with either double or single quotes, comments
    /// starting with "#" up to the end of the line, and the trimming of fields.
    /// </summary>
    public class SimpleCsvParser : ICsvParser
    {
        private readonly TextReader textReader;
        public SimpleCsvParser(TextReader textReader)
        {
            if (textReader == null)
                throw new ArgumentNullException("textReader");
            this.textReader = textReader;
        }

        /// <summary>
        /// If this is null, the first record read becomes the header row.
        /// </summary>
        public string[] CsvHeaders { get; set; }

        /// <summary>
        /// Read a record from the CSV file.
        /// </summary>
        /// <returns>
        /// A dictionary containing the data from the CSV record or null if there are no more records.
        /// </returns>
        public IDictionary<string, string> ReadDictionary()
        {
            string[] csvRecord = Read();
            if (CsvHeaders == null)
            {
                CsvHeaders = csvRecord;
                csvRecord = Read();
            }
            if (CsvHeaders == null)
                return null;
            if (csvRecord == null)
                return null;
            // A record with a different field count from the header throws instead of being padded
            // or cut short.
            if (csvRecord.Length != CsvHeaders.Length)
                throw new FormatException(string.Format("Malformed CSV record. CSV header length {0}, CSV record length {1}", CsvHeaders.Length, csvRecord.Length));
            var dictionary = new Dictionary<string, string>();
            // If header names repeat, the later column overwrites the earlier one.
            for (int ix = 0; ix < CsvHeaders.Length && ix < csvRecord.Length; ix++)
                dictionary[CsvHeaders[ix]] = csvRecord[ix];
            return dictionary;
        }

        /// <summary>
        /// Read a record from the CSV file.
        /// </summary>
        /// <returns>
        /// An array of strings containing the data from the CSV record or null if there are no more records.
        /// </returns>
        public string[] Read()
        {
            bool inComment = false;
            bool inQuotes = false;
            int quoteChar = -1;
            StringBuilder sb = new StringBuilder();
            List<string> csvRec = new List<string>();
            while (true)
            {
                // Carriage returns are dropped everywhere, including inside quotes, so CRLF files
                // read like LF files.
                int i = textReader.Read();
                if (i == '\r')
                    continue;

                // If not in quotes and a comma, save the sb as an element.
                if (!inComment && !inQuotes && i == ',')
                {
                    csvRec.Add(sb.ToString().Trim());
                    sb.Length = 0;
                    continue;
                }

                // If EOF or EOL
                if (i == -1 || i == '\n')
                {
                    if (inComment)
                    {
                        inComment = false;
                        // A comment that fills a whole line is skipped completely. A comment after
                        // some fields ends the record at the end of the line.
                        if (sb.Length == 0 && csvRec.Count == 0)
                            continue;
                    }
                    if (sb.Length == 0 && csvRec.Count == 0)
                    {
                        // A blank line is skipped, and a newline at the start of a quoted field goes
                        // on to the next line. An EOF there returns null, so an unclosed quote
                        // produces no error.
                        if (i == '\n') continue;
                        return null;
                    }
                    // Any other unclosed quote at the end of a line throws. Quoted fields cannot
                    // contain newlines, except as noted above.
                    if (inQuotes) throw new FormatException("Missing quotation mark.");
                    csvRec.Add(sb.ToString().Trim());
                    sb.Length = 0;
                    if (i == ',') continue;
                    return csvRec.ToArray();
                }
                if (!inComment && !inQuotes && i == '#')
                {
                    inComment = true;
                    continue;
                }
                if (!inComment)
                {
                    // If quote char, toggle the inQuotes flag.
                    if ((i == '"') || (i == '\''))
                    {
                        // Only the matching quote character closes the field. The other kind is
                        // taken as literal text, so "it's" keeps its apostrophe.
                        if (inQuotes && quoteChar == i)
                        {
                            inQuotes = false;
                            quoteChar = -1;
                            continue;
                        }
                        if (!inQuotes)
                        {
                            inQuotes = true;
                            quoteChar = i;
                            continue;
                        }
                        else
                        {
                            sb.Append((char)i);
                            continue;
                        }
                    }
                }
                if (!inComment)
                {
                    // Else add the char to the current sb.
                    // NOTE: leading whitespace is ignored.
                    if (sb.Length > 0 || !Char.IsWhiteSpace((char)i))
                        sb.Append((char)i);
                }
            }
        }
    }
}
