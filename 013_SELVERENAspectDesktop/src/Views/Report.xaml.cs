/*
 * Window with two buttons that each create a MapReport11by17 and keep it in the report field, one
 * in map mode and one in schedule mode.
 */
using System.Windows;
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// Interaction logic for Report.xaml
    /// </summary>
    public partial class Report : Window
    {
        /// <summary>
        /// Holds the most recent report; each button click replaces it.
        /// </summary>
        MapReport11by17 report;
        public Report()
        {
            InitializeComponent();
        }

        private void button1_Click(object sender, RoutedEventArgs e)
        {
            report = new MapReport11by17(SELVEREN.Aspect.Desktop.Resources.Help.MapReport11by17.ReportMode.MapMode);
        }

        private void button2_Click(object sender, RoutedEventArgs e)
        {

            report = new SELVEREN.Aspect.Desktop.Resources.Help.MapReport11by17(MapReport11by17.ReportMode.ScheduleMode);
        }
    }
}
