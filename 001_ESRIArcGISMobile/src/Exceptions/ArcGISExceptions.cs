/*
 * Value types carrying an integer error code and message, nested under an Error property.
 */
namespace ESRI.ArcGIS.Mobile.Exceptions
{
    internal struct JsonException
    {
        public ErrorDetail Error { get; set; }
    }
    public struct ErrorDetail
    {
        public int Code { get; set; }
        public string Message { get; set; }
    }
}
