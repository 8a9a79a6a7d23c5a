/*
 * Clickable tab that draws with a bindable Fill brush. When the left mouse button is released over
 * it, it runs its bound Command.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace SELVEREN.Aspect.Desktop.Views.Vectors
{
    public partial class Tab : UserControl
    {
        /// <summary>
        /// A null default means the tab is unfilled until a brush is set or bound.
        /// </summary>
        public static DependencyProperty FillProperty = DependencyProperty.Register("Fill", typeof(System.Windows.Media.Brush), typeof(Tab), new PropertyMetadata(null));
        public static readonly DependencyProperty CommandProperty =
         DependencyProperty.Register("Command", typeof(System.Windows.Input.ICommand), typeof(Tab));

        public Tab()
        {
            InitializeComponent();
            // Reacts to release, not press, so the command runs once the click is complete.
            this.MouseLeftButtonUp += new MouseButtonEventHandler(OnMouseClick);
        }

        void OnMouseClick(object sender, MouseButtonEventArgs e)
        {
            // CanExecute is not checked, so a bound command runs even when it reports that it
            // cannot.
            if (Command != null)
            {
                // The mouse event args are passed as the command parameter, so the command must
                // accept or ignore a MouseButtonEventArgs.
                Command.Execute(e);
            }
        }

        // Convenient accessor for Fill property
        public System.Windows.Media.Brush Fill
        {
            get { return (System.Windows.Media.Brush)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }
        public System.Windows.Input.ICommand Command
        {
            get { return (System.Windows.Input.ICommand)GetValue(CommandProperty); }
            set { SetValue(CommandProperty, value); }
        }
    }
}
