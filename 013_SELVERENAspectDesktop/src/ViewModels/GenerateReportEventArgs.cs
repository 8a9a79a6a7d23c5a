using System;
using SELVEREN.Aspect.Desktop.Views;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// Display report event arguments.
    /// </summary>
    public class GenerateReportEventArgs : EventArgs
    {
        /// <summary>
        /// Set once in the constructor and never changed.
        /// </summary>
        private readonly ReportInfo _reportInfo;

        /// <summary>
        /// Initializes a new instance.
        /// </summary>
        /// <param name="reportInfo">Information about the feature type being displayed.</param>
        public GenerateReportEventArgs(ReportInfo reportInfo)
        {
            _reportInfo = reportInfo;
        }

        /// <summary>
        /// Information about the report to be generated.
        /// </summary>
        public ReportInfo ReportInfo
        {
            get { return _reportInfo; }
        }
    }
}
