using System.Collections.Generic;
using SELVEREN.Aspect.BackgroundIo;

namespace SELVEREN.Aspect.Projects.Csv
{
    public abstract class ProjectExporter: BackgroundIoBase, IProjectExporter
    {
        protected ProjectExporter()
        {
        }

        /// <summary>
        /// Gets or sets the list of part types to export.
        /// </summary>
        public IEnumerable<string> ExportPartTypeList { get; set; }

        /// <summary>
        /// Gets or sets the list of coverage names to export.
        /// </summary>
        public IEnumerable<string> ExportCoverageList { get; set; }
    }
}
