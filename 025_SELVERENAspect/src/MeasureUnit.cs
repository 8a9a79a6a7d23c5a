namespace SELVEREN.Aspect
{
    /// <summary>
    /// Units of length offered for measurements.
    /// </summary>
    public enum MeasureUnit
    {
        Feet,
        Meters
    }
}
