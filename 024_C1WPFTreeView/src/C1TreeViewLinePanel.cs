/*
 * Keeps a single C1TreeViewLine child on this canvas whose height tracks the panel's rendered
 * height. Each render size change calls Refresh, which creates and binds the line when there is
 * none, resizes the existing one otherwise, and removes it when the height drops to zero.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media.Animation;

namespace C1.WPF.TreeView
{
    /// <summary>
    /// Represents the panel that contains line2 to display visual line between C1TreeView items.
    /// </summary>
    [C1.CodeGeneration.C1Control(NeedsInitializeStatic = true)]
    public partial class C1TreeViewLinePanel : Canvas
    {
        #region override

        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);

            Refresh(sizeInfo.NewSize.Height);
        }

        #endregion override

        #region private

        private void Refresh(double newHeight)
        {
            // A zero height clears all children, so the next nonzero height builds a fresh,
            // rebound line.
            if (newHeight == 0)
            {
                this.Children.Clear();
                return;
            }
            if (this.Children.Count == 0)
            {
                C1TreeViewLine path = new C1TreeViewLine();
                // Style, stroke, thickness and dash array of the line come from the panel's
                // LineStyle, LineStroke, LineThickness and LineDashArray properties.
                C1.WPF.Core.BindingEx.SetBinding(path, FrameworkElement.StyleProperty, this, "LineStyle", BindingMode.Default, null, true);
                C1.WPF.Core.BindingEx.SetBinding(path, C1TreeViewLine.StrokeProperty, this, "LineStroke", BindingMode.Default, null, true);
                C1.WPF.Core.BindingEx.SetBinding(path, C1TreeViewLine.StrokeThicknessProperty, this, "LineThickness", BindingMode.Default, null, true);
                C1.WPF.Core.BindingEx.SetBinding(path, C1TreeViewLine.StrokeDashArrayProperty, this, "LineDashArray", BindingMode.Default, null, true);
                this.Children.Add(path);
                // Pinned to the top so the line spans from 0 down to newHeight.
                path.SetValue(Canvas.TopProperty, 0.0);
                path.Height = newHeight;
            }
            else
                ((Children[0] as C1TreeViewLine) as FrameworkElement).Height = newHeight;
        }

        #endregion private

        #region internal

        /// <summary>
        /// Set by OnApplyTemplate and cleared by Dispose.
        /// </summary>
        private bool IsUIInitialized { get; set; }

        #endregion internal
    }
}
