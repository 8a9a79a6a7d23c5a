/*
 * Registers a DevExpress theme and applies it to the main window before its XAML components load.
 * It shuts the whole application down when the window is minimized and keeps the log view scrolled
 * to its newest text.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Core;
using MessageBox = System.Windows.MessageBox;

namespace SELVEREN.Aspect.GdbExporterApp {
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow {

        /// <summary>
        /// Initializes a new instance of the <see cref="MainWindow"/> class.
        /// </summary>
        public MainWindow() {

            Theme dxTheme = new Theme("Aspect", "DevExpress.Xpf.Themes.Aspect.v12.2") { AssemblyName = "DevExpress.Xpf.Themes.Aspect.v12.2" };
            Theme.RegisterTheme(dxTheme);
            ThemeManager.SetTheme(this, dxTheme);

            this.InitializeComponent();
            StateChanged += OnWindowStateChanged;
        }

        private void OnWindowStateChanged(object sender, EventArgs e) {
            switch (WindowState) {
                case WindowState.Minimized:
                    // Minimizing ends the application rather than leaving the window in the
                    // taskbar.
                    Application.Current.Shutdown();
                    break;
                case WindowState.Normal:
                case WindowState.Maximized:
                    break;
                default:
                    // Any window state other than the three listed throws.
                    throw new ArgumentOutOfRangeException();
            }
        }

        private void OnLogTextChanged(object sender, TextChangedEventArgs e) {
            // Runs on every change to the log text, so the latest entry stays in view.
            LogScrollViewer.ScrollToBottom();
        }
    }
}
