/*
 * Holds one CSV parse failure (the line numbers involved, the offending data text and a message)
 * and renders it as a single line of text for display or logging.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SELVEREN.Common.Csv
{
    public class CsvParseError
    {
        public CsvParseError(IList<int> lineNumbers, string data, string message)
        {
            LineNumbers = lineNumbers;
            Data = data;
            Message = message;
        }

        public string Data { get; set; }
        public IList<int> LineNumbers { get; set; }
        public string Message { get; set; }

        public override string ToString()
        {
            var sb = new StringBuilder();

            sb.Append("Line Number(s): ");
            // With lines [3, 7, 9], the loop writes "3,7," and the last number is written with two
            // trailing spaces, giving "Line Number(s): 3,7,9  Data: ..."; a null or empty list
            // leaves the label followed directly by "Data:".
            if (LineNumbers != null && LineNumbers.Count >= 1)
            {
                for (var i = 0; i < LineNumbers.Count - 1; i++)
                {
                    sb.Append(LineNumbers[i] + ",");
                }

                sb.Append(LineNumbers[LineNumbers.Count - 1] + "  ");
            }

            sb.AppendFormat("Data: {0}  ", Data);
            sb.AppendFormat("Message: {0}  ", Message);

            return sb.ToString();
        }
    }
}
