/*
 * Internal numbering of domain kinds, coded and range, from one.
 */
namespace ESRI.ArcGIS.Mobile
{
    internal enum DomainType
    { 
        CodedDomain = 1,
        RangeDomain = 2,
    }
}
