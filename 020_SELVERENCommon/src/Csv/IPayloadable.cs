/*
 * Contract for types that can hand out their data as a CSV payload.
 */
namespace SELVEREN.Common.Csv
{
    public interface IPayloadable
    {
        CsvPayload GetCsvPayload();
    }
}
