/*
 * Holds a CSV header and the rows added under it. Each get of Header or Data wraps the live list
 * in a new read-only view. Callers can therefore add rows only through AddData, and rows added
 * later still show through a view they already hold.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace SELVEREN.Common.Csv
{
    /// <summary>
    /// Wrapper around the actual data in csv that is transferring.  Handles a group of data.
    /// </summary>
    public class CsvPayload
    {
        private readonly IList<string> _header;
        private readonly IList<IList<string>> _data;

        public CsvPayload(IList<string> header)
        {
            if (header == null)
                throw new ArgumentNullException("header");
            _header = header;
            _data = new List<IList<string>>();
        }

        public ReadOnlyCollection<string> Header
        {
            get { return new ReadOnlyCollection<string>(_header); }
        }

        public ReadOnlyCollection<IList<string>> Data
        {
            get { return new ReadOnlyCollection<IList<string>>(_data); }
        }

        public void AddData(IList<string> data)
        {
            if (data == null)
                throw new ArgumentNullException("data");

            // Only rows that are too long fail. Under a three-column header, a two-field row is
            // kept as it is, without padding.
            if (data.Count > Header.Count)
                throw new ArgumentException("The data has more entries than the number of available columns for this data group.");

            _data.Add(data);
        }
    }
}
