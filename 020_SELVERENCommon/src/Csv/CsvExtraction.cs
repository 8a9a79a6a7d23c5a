using System.Collections.Generic;

namespace SELVEREN.Common.Csv
{
    /// <summary>
    /// When importing a csv file, it is possible to have issues with the data within the csv file.
    /// This class relays the result of a csv extraction.  It relays any of the parse errors, and
    /// the csv payload that was extracted from the file.
    /// </summary>
    public class CsvExtraction
    {
        public CsvPayload CsvPayload { get; private set; }

        public IList<CsvParseError> ParseErrors { get; private set; }

        /// <summary>
        /// Neither argument is checked here. CsvImporter always passes both non-null, and it
        /// returns null itself when the file has no header.
        /// </summary>
        public CsvExtraction(CsvPayload csvPayload, IList<CsvParseError> parseErrors)
        {
            CsvPayload = csvPayload;
            ParseErrors = parseErrors;
        }

    }
}
