using System.Collections;
using System.Drawing;
using System.Linq;
using DevExpress.XtraReports.UI;
using SELVEREN.Aspect.Desktop.Views;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// The printed map report: map, title block and one legend row per visible part type.
    /// </summary>
    public class MapReportTests
    {
        [Fact]
        public void Letter_map_report_lays_out_the_map_title_block_and_one_legend_row_per_part_type()
        {
            using (var map = new Bitmap(40, 30))
            using (var icon = new Bitmap(16, 16))
            using (var scaleBar = new Bitmap(60, 10))
            using (var report = new MapReport8by11(MapReport8by11.ReportMode.MapMode))
            {
                var info = new ReportInfo
                {
                    ReportMap = map,
                    Title = "Main Street",
                    MapName = "Main Street valves",
                    CreatedBy = "J. Doe",
                    Notes = "Check valve 7",
                    ScaleBarImage = scaleBar,
                    LegendData = new ArrayList
                    {
                        new PartRecord(icon, "Valve"),
                        new PartRecord(icon, "Hydrant"),
                        new PartRecord(icon, "Main"),
                    },
                };

                report.LoadReportInfo(info);
                report.CreateDocument();

                var page = Assert.Single(report.Pages);
                var labels = page.Content.OfType<XRLabel>().Select(l => l.Text).ToList();
                Assert.Contains("Main Street", labels);
                Assert.Contains("Created by: J. Doe", labels);
                Assert.Contains("Notes:\r\nCheck valve 7", labels);
                // The first legend row fills the template row; each further one is a new row,
                // 17 points apart after a one-point gap.
                var legend = page.Content.OfType<XRLabel>().Where(l => new[] { "Valve", "Hydrant", "Main" }.Contains(l.Text)).ToList();
                Assert.Equal(new[] { "Valve", "Hydrant", "Main" }, legend.Select(l => l.Text));
                Assert.Equal(new[] { 18, 35 }, legend.Skip(1).Select(l => l.Location.Y - legend[0].Location.Y));
                Assert.Contains(page.Content.OfType<XRPictureBox>(), p => p.Image == map);
                Assert.Contains(page.Content.OfType<XRPictureBox>(), p => p.Image == scaleBar);
            }
        }
    }
}
