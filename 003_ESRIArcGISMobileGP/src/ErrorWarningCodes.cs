/*
 * Holds the integer codes for critical error conditions as compile-time constants visible only
 * inside this assembly.
 */
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

using ESRI.ArcGIS.Mobile.GP;
using System.Resources;

namespace ESRI.ArcGIS.Mobile.GP
{
    /// <summary>
    /// Error code values for critical errors.
    /// </summary>
    internal static class ErrorWarningCodes
    {
        #region Critical Error Codes
        /// <summary>
        /// The catch-all code sits far outside the 70001–70014 run used for specific conditions, so
        /// codes appended after 70014 stay distinct from it.
        /// </summary>
        internal const int UnknownCriticalError = 999999;
        /// <summary>
        /// Specific codes run consecutively from 70001 with no gaps, so the next free value is
        /// 70015.
        /// </summary>
        internal const int UnableToDeleteOutputFolderContents = 70001;
        internal const int ErrorOpeningMapDocument = 70002;
        internal const int ErrorCreatingMobileCacheSchema = 70003;
        internal const int ErrorOpeningMobileCache = 70004;
        internal const int CacheDoesNotExist = 70005;
        internal const int OutputAlreadyExists = 70006;
        internal const int OutputAlreadyExistsWithDifferentVersion = 70007;
        internal const int ErrorChangingVersion = 70008;
        internal const int NotValidMxdFile = 70009;
        internal const int MapDocDoesNotExist = 70010;
        internal const int UnableToCopyAmpFileToOutput = 70011;
        internal const int UnableToLocateTemplateAmp = 70012;
        internal const int PostingUpdatesForLayerFailed = 70013;
        internal const int ExtractingFromLayerFailed = 70014;
    }
    #endregion
}
