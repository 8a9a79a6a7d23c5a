using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SELVEREN.Common.Csv
{
    /// <summary>
    /// Encapsulate methods for dealing with csv files.  Does handle comma seperated 
    /// wholly within double quotes.
    /// </summary>
    public class CsvImporter
    {
        #region Private Members
        /// <summary>
        /// Using positive look ahead to seperate the csv file by its seperator.
        /// </summary>
        private const string CSV_REGEX_FORMAT = @"{0}(?=(?:[^""]*""[^""]*"")*(?![^""]*""))";
        private const char DOUBLE_QUOTE = '\"';
        private const string DOUBLE_DOUBLE_QUOTE = "\"\"";
        private const string FIELD_CLOSER_FORMAT = "\"{0}";
        private const string FIELD_OPENER_FORMAT = "{0}\"";
        private readonly StreamReader _inputStreamReader;
        private readonly Regex _splitterRegex;
        private string _fieldCloser;
        private string _fieldOpener;
        #endregion

        #region Constructors
        /// <summary>
        /// The separator comes from the current UI culture's list separator. Files written under a
        /// culture that uses another separator must pass it explicitly.
        /// </summary>
        public CsvImporter(StreamReader inputStreamReader)
            : this(inputStreamReader, CultureInfo.CurrentUICulture.TextInfo.ListSeparator)
        { }

        public CsvImporter(StreamReader inputStreamReader, string listSeperator)
        {
            if (inputStreamReader == null)
                throw new ArgumentNullException("inputStreamReader");

            if (string.IsNullOrEmpty(listSeperator))
                throw new ArgumentException("The list seperator cannot be an empty string.", "listSeperator");

            _inputStreamReader = inputStreamReader;
            ListSeperator = listSeperator;
            // The separator is escaped before it is inserted into the pattern, so regex
            // metacharacters such as "|" or "." split literally. The lookahead splits only where
            // an even number of quotes follows, which means outside quoted fields. For example,
            // a,"b,c",d splits into a, "b,c" and d.
            _splitterRegex = new Regex(string.Format(CSV_REGEX_FORMAT, Regex.Escape(ListSeperator)), RegexOptions.Compiled);
        } 
        #endregion

        #region Public Methods
        /// <summary>
        /// Extracts the csv payload from the csv file.
        /// </summary>
        /// <returns>The extracted csv payload.</returns>
        public CsvExtraction ExtractCsvPayload()
        {
            // Counting reads the whole stream and seeks back to the start, so the stream must be
            // seekable.
            var totalRows = GetLineCount(_inputStreamReader);
            var currentRow = 0;

            //Let's read to see what the HEADER row is.
            string row;
            // Leading blank lines are skipped but still counted. A file holding only blank lines
            // returns null instead of an extraction.
            while (string.IsNullOrEmpty(row = _inputStreamReader.ReadLine()))
            {
                //empty row, so we continue to read down the list to find the data.
                currentRow++;

                //We are at the end of the file it seems, there is no header.
                if (_inputStreamReader.EndOfStream)
                    return null;
            }
            currentRow++;

            var header = _splitterRegex.Split(row).ToList();
            OnProgressChanged(currentRow, totalRows);
            var csvPayload = new CsvPayload(header);
            var parseErrors = new List<CsvParseError>();

            var currentRowContents = new StringBuilder();
            var currentRowNumbers = new List<int>();
            var rowHasIssue = false;
            // Reading stops at the first blank line, so rows after it are never imported.
            while (!_inputStreamReader.EndOfStream &&
                   !string.IsNullOrEmpty(row = _inputStreamReader.ReadLine()))
            {
                currentRow++;
                string currentRowText;

                // A previous row left a quoted field open. A continuation line is joined to it;
                // any other line reports the pending rows as one error and is then parsed on its
                // own.
                if (rowHasIssue)
                {
                    if (IsContinuation(row))
                    {
                        currentRowContents.AppendLine();
                        currentRowContents.Append(row);
                        currentRowNumbers.Add(currentRow);
                        currentRowText = currentRowContents.ToString();
                    }
                    else
                    {
                        parseErrors.Add(new CsvParseError(currentRowNumbers, currentRowContents.ToString(), "The row is not a valid csv row"));
                        currentRowContents.Length = 0;
                        currentRowNumbers = new List<int>();
                        rowHasIssue = false;
                        currentRowText = row;
                        OnProgressChanged(currentRow, totalRows);
                    }
                }
                else
                {
                    currentRowText = row;
                }

                // When rows were joined, the combined text is tested, so a field spanning lines is
                // split as a single row.
                if (AllFieldsTerminate(currentRowText))
                {
                    var split = _splitterRegex.Split(currentRowText);
                    var currentRowData = new List<string>();
                    string currentRowField;
                    foreach (string r in split)
                    {
                        // Outer quotes are stripped only when a field both starts and ends with
                        // one. Doubled quotes then collapse, so "say ""hi""" becomes say "hi".
                        if (r.Length > 0 && r[0] == '\"' && r[r.Length - 1] == '\"')
                            currentRowField = r.Substring(1, r.Length - 2);
                        else
                            currentRowField = r;

                        currentRowField = currentRowField.Replace(DOUBLE_DOUBLE_QUOTE, DOUBLE_QUOTE.ToString());
                        currentRowData.Add(currentRowField);
                    }
                    csvPayload.AddData(currentRowData);
                    OnProgressChanged(currentRow, totalRows);
                    currentRowContents.Length = 0;
                    currentRowNumbers = new List<int>();
                    rowHasIssue = false;
                }
                else if (!rowHasIssue)
                {
                    // The first failing line starts an accumulation that later lines may continue.
                    currentRowContents.Append(row);
                    currentRowNumbers.Add(currentRow);
                    rowHasIssue = true;
                }
            }

            // A quoted field still open at the end of the input is reported rather than dropped.
            if (rowHasIssue)
            {
                parseErrors.Add(new CsvParseError(currentRowNumbers, currentRowContents.ToString(), "The row is not a valid csv row"));
                currentRowContents.Length = 0;
            }


            return new CsvExtraction(csvPayload, parseErrors);
        }

        /// <summary>
        /// When the process is running this event is called so the end user knows how the process is moving.
        /// </summary>
        public event EventHandler<ProgressEventArgs> ProgressChanged;

        /// <summary>
        /// Gets the text used to indicate the end of a column in the csv file.
        /// </summary>
        public string ListSeperator { get; private set; } 
        #endregion

        #region Private Methods
        /// <summary>
        /// Handlers run synchronously on the thread that is reading the file.
        /// </summary>
        private void OnProgressChanged(int rowsRead, int totalRows)
        {
            //Notify whoever is listening of our progress.
            if (ProgressChanged != null)
                ProgressChanged(this, new ProgressEventArgs(rowsRead, totalRows));
        }

        /// <summary>
        /// This method returns the total lines that are within the file.
        /// </summary>
        /// <param name="streamReader"></param>
        /// <returns></returns>
        private int GetLineCount(StreamReader streamReader)
        {
            streamReader.BaseStream.Seek(0, SeekOrigin.Begin);

            var currentLine = 0;
            // Blank lines count toward the total. Because extraction stops at the first blank
            // line, progress may never reach the total.
            while (!_inputStreamReader.EndOfStream)
            {
                _inputStreamReader.ReadLine();
                currentLine++;
            }
            streamReader.BaseStream.Seek(0, SeekOrigin.Begin);
            streamReader.DiscardBufferedData();
            if (streamReader.Peek() == '\uFEFF')
                streamReader.Read();
            return currentLine;
        }

        /// <summary>
        /// Returns true if the string has all "'s terminated; e.g., "ready", "go".
        /// Does not process strings such as C#, "quotes".  This is because the second field is incomplete, and does not terminate.
        /// </summary>
        /// <param name="row"></param>
        /// <returns></returns>
        private bool AllFieldsTerminate(string row)
        {
            // Returns true when there is no quote, when the last quote ends the row, or when a
            // separator directly follows the last quote. With ",", the row "a","b gives false.
            // Only one character after the quote is compared, so a multi-character separator
            // always gives false here.
            var lastQuote = row.LastIndexOf('\"');

            if (lastQuote == -1)
                return true;

            if (lastQuote == row.Length - 1)
                return true;

            if (row.Length - 1 == lastQuote || row[lastQuote + 1].ToString() != ListSeperator)
                return false;

            return true;
        }

        /// <summary>
        /// The closer is a quote followed by the separator (or a quote ending the line), and the
        /// opener is the separator followed by a quote. Both are built on first use. With ",", the
        /// line end",next continues an open field because it holds a closer and no opener.
        /// </summary>
        private bool IsContinuation(string row)
        {
            if (string.IsNullOrEmpty(_fieldCloser))
                _fieldCloser = string.Format(FIELD_CLOSER_FORMAT, ListSeperator);
            var indexOfFieldCloser = row.IndexOf(_fieldCloser);
            if (indexOfFieldCloser == -1 && row.EndsWith("\""))
                indexOfFieldCloser = row.Length - 1;
            if (indexOfFieldCloser == -1)
                return false;

            if (string.IsNullOrEmpty(_fieldOpener))
                _fieldOpener = string.Format(FIELD_OPENER_FORMAT, ListSeperator);
            var indexOfFieldOpener = row.IndexOf(_fieldOpener);

            // Indicates a side effect that continues the line, that a quote will be in computer, " -> we don't assume this is done wholly on purpose. 
            if (indexOfFieldOpener == -1)
                return true;

            // indicates computer, " is to be continued until the next one.
            if (indexOfFieldOpener > indexOfFieldCloser)
                return true;

            return false;
        } 
        #endregion
    }
}
