namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// The angular unit factor class.
    /// Includes the factor to convert to radians for the following angular units:
    /// degree, gon, grad, microradian, mil 6400, minute, minute centesimal, radian, second, second centesimal.
    /// </summary>
    public class PeAngunitFactor
    {
        /// <summary>
        /// The factor to convert degrees to radian
        /// </summary>
        public const double PE_U_DEGREE_FACTOR = 0.017453292519943295;
        /// <summary>
        /// The factor to convert gon to radian
        /// </summary>
        public const double PE_U_GON_FACTOR = 0.0157079632679489670;
        /// <summary>
        /// The factor to convert grad to radian
        /// </summary>
        public const double PE_U_GRAD_FACTOR = 0.0157079632679489670;
        /// <summary>
        /// The factor to convert microradian to radian
        /// </summary>
        public const double PE_U_MICRORADIAN_FACTOR = 0.000001000;
        /// <summary>
        /// The factor to convert mil 6400 to radian
        /// </summary>
        public const double PE_U_MIL_6400_FACTOR = 0.0009817477042468104;
        /// <summary>
        /// The factor to convert minute to radian
        /// </summary>
        public const double PE_U_MINUTE_FACTOR = 0.0002908882086657216;
        /// <summary>
        /// The factor to convert minute centesimal to radian
        /// </summary>
        public const double PE_U_MINUTE_CENTESIMAL_FACTOR = 0.00015707963267948965;
        /// <summary>
        /// The factor to convert radian to radian
        /// </summary>
        public const double PE_U_RADIAN_FACTOR = 1.0;
        /// <summary>
        /// The factor to convert seconds to radian
        /// </summary>
        public const double PE_U_SECOND_FACTOR = 0.000004848136811095360;
        /// <summary>
        /// The factor to convert second centesimal to radian
        /// </summary>
        public const double PE_U_SECOND_CENTESIMAL_FACTOR = 0.00000157079632679489670;
    }
}
