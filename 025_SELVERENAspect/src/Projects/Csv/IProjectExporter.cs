using System.Collections.Generic;
using SELVEREN.Aspect.BackgroundIo;

namespace SELVEREN.Aspect.Projects.Csv
{
    /// <summary>
    /// A background export of a project's part types and coverages.
    /// </summary>
    public interface IProjectExporter : IBackgroundIo
    {
        IEnumerable<string> ExportPartTypeList { get; set; }

        IEnumerable<string> ExportCoverageList { get; set; }
    }
}
