// Stand-in for the desktop GIS's geometry objects (host of the geoprocessing tools): the
// envelope of an extent and a map's spatial reference.
namespace ESRI.ArcGIS.Geometry
{
    public interface IEnvelope
    {
        double XMin { get; set; }
        double YMin { get; set; }
        double XMax { get; set; }
        double YMax { get; set; }
        bool IsEmpty { get; }
    }

    /// <summary>
    /// Empty until its bounds are set (a new envelope has NaN bounds) or when min passes max.
    /// </summary>
    public class EnvelopeClass : IEnvelope
    {
        public EnvelopeClass()
        {
            XMin = YMin = XMax = YMax = double.NaN;
        }

        public double XMin { get; set; }
        public double YMin { get; set; }
        public double XMax { get; set; }
        public double YMax { get; set; }

        public bool IsEmpty
        {
            get { return !(XMin <= XMax && YMin <= YMax); }
        }
    }

    public interface ISpatialReference
    {
        string Name { get; }
    }
}
