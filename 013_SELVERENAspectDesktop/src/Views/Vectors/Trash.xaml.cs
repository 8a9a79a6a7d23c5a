/*
 * A vector icon control whose Fill brush is a dependency property, so XAML can bind it, style it
 * or animate it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace SELVEREN.Aspect.Desktop.Views.Vectors
{
    /// <summary>
    /// Interaction logic for Trash.xaml
    /// </summary>
    public partial class Trash : Control
    {
        /// <summary>
        /// When Fill is not set, the registered default is DimGray.
        /// </summary>
        public static readonly DependencyProperty FillProperty =
            DependencyProperty.Register("Fill", typeof(Brush), typeof(Trash), new PropertyMetadata(Brushes.DimGray));
        public Trash()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The wrapper only gets and sets the dependency property value and adds no logic of its
        /// own.
        /// </summary>
        public Brush Fill
        {
            get { return (Brush)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }
    }
}
