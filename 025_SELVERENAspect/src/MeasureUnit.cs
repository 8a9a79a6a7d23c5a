/*
 * Two units of length, Feet and Meters; every other name here is an alias for one of them.
 */
namespace SELVEREN.Aspect
{
    public enum MeasureUnit
    {
        Feet,
        Meters,

        // Names the programs use.
        Foot = Feet,
        English = Feet,
        Imperial = Feet,
        FeetAndInches = Feet,
        Meter = Meters,
    }
}
