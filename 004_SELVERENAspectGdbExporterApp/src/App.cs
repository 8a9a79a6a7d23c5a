using System;
using DevExpress.Xpf.Core;
using ESRI.ArcGIS.Client.Geometry;
using SELVEREN.Common.Logging;
using SELVEREN.Aspect.GdbExporterApp.Model;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Projects.Visits;
using ArgumentException = System.ArgumentException;
using Point = System.Windows.Point;
using ShapefileType = ESRI.ArcGIS.Client.FeatureService.ShapefileType;

namespace SELVEREN.Aspect.GdbExporterApp
{
    public partial class App : ProjectApp
    {

    }
}
