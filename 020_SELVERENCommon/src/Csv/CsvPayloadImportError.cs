/*
 * Holds one failed cell from a CSV import: the row's values, the header, the index of the bad
 * column, a message, and whether the error voids the whole row. ToString flattens it into one log
 * line.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text;

namespace SELVEREN.Common.Csv
{
    public class CsvPayloadImportError
    {
        public CsvPayloadImportError(IList<string> csvRow, IList<string> header, int columnWithError, string errorMessage, bool fatalForRow)
        {
            // Wraps the caller's lists rather than copying them, so later changes to those lists
            // still show through these properties.
            CsvRow = new ReadOnlyCollection<string>(csvRow);
            CsvHeader = new ReadOnlyCollection<string>(header);
            ColumnWithError = columnWithError;
            ErrorMessage = errorMessage;
            FatalForRow = fatalForRow;
        }

        public bool FatalForRow { get; private set; }

        public ReadOnlyCollection<string> CsvRow { get; private set; }

        public ReadOnlyCollection<string> CsvHeader { get; private set; }

        public int ColumnWithError { get; private set; }

        public string ErrorMessage { get; private set; }

        public override string ToString()
        {
            var sb = new StringBuilder();

            sb.Append("Row With Error: ");
            if (CsvRow != null && CsvRow.Count > 0)
            {
                // Every cell except the last is followed by a tab, and the last by two spaces. So
                // ["a","b"] gives "Row With Error: a\tb  Column With Error: …".
                for (int i = 0; i < CsvRow.Count - 1; i++)
                {
                    sb.Append(CsvRow[i] + "\t");
                }

                sb.Append(CsvRow[CsvRow.Count - 1] + "  ");
            }

            sb.AppendFormat("Column With Error: {0}  ", ColumnWithError);
            sb.AppendFormat("Message: {0}  ", ErrorMessage);
            
            return sb.ToString();
        }
    }
}
