/*
 * Contract for types that take in a CSV payload and return the import errors they found.
 */
using System.Collections.Generic;

namespace SELVEREN.Common.Csv
{
    public interface IPayloadImportable
    {
        IList<CsvPayloadImportError> ImportCsvPayload(CsvPayload csvPayload);
    }
}
