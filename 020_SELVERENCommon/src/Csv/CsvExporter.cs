/*
 * Writes a CsvPayload to a StreamWriter supplied by the caller as delimited text. It writes a
 * header line and then one line per data row, raises ProgressChanged after each data row and
 * flushes once at the end. Each row goes through GetDelimitedCsvRow, which escapes every field
 * with GetCleanCsvField and joins the fields with the separator chosen at construction. The static
 * helpers share no state with an instance and can be used alone; without a separator argument they
 * use the current UI culture's list separator.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Globalization;

namespace SELVEREN.Common.Csv
{
    public class CsvExporter
    {

        #region Internal Constants
        private const string DOUBLE_QUOTE = "\"";
        private const string DOUBLE_DOUBLE_QUOTE = "\"\"";
        /// <summary>
        /// Wraps a field in double quotes after its inner quotes have already been doubled.
        /// </summary>
        private const string QUOTED_FIELD_FORMAT = "\"{0}\"";
        #endregion

        #region Private Variables

        /// <summary>
        /// The caller owns this writer; the exporter writes to it and flushes it but never closes
        /// or disposes it.
        /// </summary>
        private readonly StreamWriter _outputStream;

        #endregion

        #region Public Properties

        /// <summary>
        /// Event fired to notify when progress has changed
        /// </summary>
        public event EventHandler<ProgressEventArgs> ProgressChanged;

        /// <summary>
        /// Character used to separate fields
        /// </summary>
        public string ListSeperator { get; private set; }

        #endregion

        #region Constructors

        /// <summary>
        /// The separator comes from the current UI culture, so the same data may be written with a
        /// comma on one machine and a semicolon on another.
        /// </summary>
        public CsvExporter(StreamWriter outputStream) : this(outputStream, CultureInfo.CurrentUICulture.TextInfo.ListSeparator) { }

        public CsvExporter(StreamWriter outputStream, string separatorCharacter)
        {
            if (outputStream == null)
            {
                throw new ArgumentNullException("outputStream");
            }

            // An empty separator is rejected as well, with the same exception type as a null one.
            if (String.IsNullOrEmpty(separatorCharacter))
            {
                throw new ArgumentNullException("separatorCharacter");
            }
            _outputStream = outputStream;
            ListSeperator = separatorCharacter;
        }
        #endregion

        #region Public Methods
        public void ExportCsvPayload(CsvPayload csvPayload)
        {
            if (csvPayload == null)
            {
                throw new ArgumentNullException("csvPayload");
            }

            var headerRow = GetDelimitedCsvRow(csvPayload.Header, ListSeperator);
            _outputStream.WriteLine(headerRow);

            // No event fires for the header, so an empty Data list reports no progress at all; for
            // 3 rows the events carry 1/3, 2/3 and 3/3.
            var rowsExported = 0;
            var totalRows = csvPayload.Data.Count;
            foreach (var recordRow in csvPayload.Data)
            {
                var delimitedRecordRow = GetDelimitedCsvRow(recordRow, ListSeperator);
                _outputStream.WriteLine(delimitedRecordRow);
                rowsExported++;
                NotifyProgressChanged(rowsExported, totalRows);
            }
            _outputStream.Flush();
        }

        private void NotifyProgressChanged(int completed, int total)
        {
            if (ProgressChanged != null)
            {
                ProgressChanged(this, new ProgressEventArgs(completed, total));
            }
        }
        #endregion

        #region Public Static Methods
        public static string GetDelimitedCsvRow(IList<string> data) { return GetDelimitedCsvRow(data, CultureInfo.CurrentUICulture.TextInfo.ListSeparator); }
        /// <summary>
        /// The last field is appended after the loop, so no trailing separator is written. An empty
        /// list makes data.Count - 1 equal -1, and the indexer throws. Example with ",": ["a", "
        /// b", ""] gives a," b","".
        /// </summary>
        public static string GetDelimitedCsvRow(IList<string> data, string seperator)
        {
            var builder = new StringBuilder();
            for (var i = 0; i < data.Count - 1; i++)
            {
                var field = GetCleanCsvField(data[i], seperator);
                builder.Append(field);
                builder.Append(seperator);
            }
            var lastItem = GetCleanCsvField(data[data.Count - 1], seperator);
            builder.Append(lastItem);

            return builder.ToString();
        }

        public static string GetCleanCsvField(string field)
        {
            return GetCleanCsvField(field, CultureInfo.CurrentUICulture.TextInfo.ListSeparator);
        }

        public static string GetCleanCsvField(string field, string seperator)
        {
            // An empty field becomes "" rather than nothing; a null field throws here.
            if (field.Length == 0)
            {
                return DOUBLE_DOUBLE_QUOTE;
            }

            var cleanField = field;

            // Add the seperator requirement
            var needsQuotes = false;
            // Any quote forces quoting, so the separator checks below are skipped: 5" tall becomes
            // "5"" tall".
            if (cleanField.Contains(DOUBLE_QUOTE))
            {
                cleanField = cleanField.Replace(DOUBLE_QUOTE, DOUBLE_DOUBLE_QUOTE);
                needsQuotes = true;
            }

            // If the field doesn't already contain quotes (see previous if statement), check for the seperator. If it has it, we need quotes
            // Also, check leading and trailing white space and put quotes for that, since some processors (like Access) will clip off white space
            if (!needsQuotes)
            {
                // Only the space character counts at the ends, not tabs; indexing [0] is safe
                // because empty input has already returned.
                needsQuotes = (cleanField.Contains(seperator) || cleanField.Contains("\n") || cleanField.Contains("\r"));
                needsQuotes = needsQuotes ||
                              (cleanField[0] == ' ') ||
                              //field starts with whitespace
                              (cleanField[cleanField.Length - 1] == ' ');
                //field ends with whitespace
            }

            // Now fix up the field and send it back.
            if (needsQuotes)
            {
                cleanField = String.Format(QUOTED_FIELD_FORMAT, cleanField);
            }

            return cleanField;
        }
        #endregion
    }
}
