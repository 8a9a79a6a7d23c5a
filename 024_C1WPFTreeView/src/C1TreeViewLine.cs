using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using System.ComponentModel;

namespace C1.WPF.TreeView
{
    /// <summary>
    /// Represents the control that draws line inside of C1TreeViewLinePanel to display hierachy in 
    /// C1TreeView.
    /// </summary>
    [C1.CodeGeneration.C1Control(NeedsInitializeStatic = true)]
    [C1.CodeGeneration.C1TemplatePart(Name = "Line", Type = typeof(Shape))]
    [TemplatePart(Name = "Line", Type = typeof(Shape))]
    public partial class C1TreeViewLine
    {
        #region fields

        // templates
        Shape _elementLine;

        #endregion fields

        #region public

        #region dependency properties

        /// <summary>
        /// Identifies the Data dependency property.
        /// </summary>
        public static readonly DependencyProperty DataProperty = DependencyProperty.Register(
            "Data", 
            typeof(Geometry), 
            typeof(C1TreeViewLine),
            new PropertyMetadata(null));

        /// <summary>
        /// The Data to create line.
        /// </summary>
        public Geometry Data
        {
            get { return (Geometry)GetValue(DataProperty); }
            set { SetValue(DataProperty, value); }
        }

        #endregion

        /// <summary>
        /// The handler is attached in InitializeModel to this instance's own event, so sender is
        /// this control.
        /// </summary>
        private void C1TreeViewLine_StrokeDashArrayChanged(object sender, C1.WPF.Core.PropertyChangedEventArgs<DoubleCollection> e)
        {
            (sender as C1TreeViewLine).UpdateLinePart();
        }

        /// <summary>
        /// Does nothing until OnApplyTemplate has found the "Line" part, and again after
        /// Dispose(true). That is why InitializeUI calls it once the template applies.
        /// </summary>
        private void UpdateLinePart()
        {
            if (_elementLine != null)
                _elementLine.StrokeDashArray = this.StrokeDashArray;
        }

        // the part that should be changed in different layouts from C1TreeView
        internal Shape Path
        {
            // Null before the template is applied and after Dispose(true).
            get { return _elementLine; }
        }


        #endregion public

        #region internal

        private bool IsUIInitialized { get; set; }

        #endregion internal
    }
}
