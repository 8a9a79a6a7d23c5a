using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;

namespace C1.WPF.TreeView
{
    /// <summary>
    /// Represent a  <see cref="ToggleButton"/> control that you can use to expand or collapse tree view node content. 
    /// </summary>
    public class C1TreeViewExpandButton : ToggleButton
    {
        static C1TreeViewExpandButton()
        {
            // Only checked and unchecked states, so every click toggles between expanded and
            // collapsed with no indeterminate step.
            IsThreeStateProperty.OverrideMetadata(typeof(C1TreeViewExpandButton), new FrameworkPropertyMetadata(false));
            // Collapsed by default. The button stays hidden until a style or binding sets
            // Visibility.
            VisibilityProperty.OverrideMetadata(typeof(C1TreeViewExpandButton), new FrameworkPropertyMetadata(System.Windows.Visibility.Collapsed));
        }

        /// <summary>
        /// Required to compile template parts
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
        }
    }
}
