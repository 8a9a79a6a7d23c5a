#pragma warning disable 1591

namespace C1.WPF.TreeView
{
	using System;
	using System.ComponentModel;
	using System.Diagnostics.CodeAnalysis;
	using System.Windows;
	using System.Windows.Automation;
	using System.Windows.Automation.Peers;
	using System.Windows.Controls;
	using System.Windows.Controls.Primitives;
	using System.Windows.Ink;
	using System.Windows.Media;
	using System.Windows.Media.Effects;
	using System.Windows.Threading;
	using System.Windows.Resources;
	using System.Windows.Markup;
	using System.Windows.Media.Animation;
	using C1.WPF.Core;
	using C1.WPF.TreeView;
	using C1.Util.Licensing;
	
	
	public partial class C1TreeViewLine : System.Windows.Controls.Control
	{
		
		/// <summary>Sets default values for custom dependency properties.</summary>
		private static void InitializeStatic()
		{
			// The line is decoration. It takes no tab stop, focus or mouse hits, so clicks reach
			// the elements beneath it.
			C1TreeViewLine.IsTabStopProperty.OverrideMetadata(typeof(C1TreeViewLine), new FrameworkPropertyMetadata(false));
			C1TreeViewLine.IsHitTestVisibleProperty.OverrideMetadata(typeof(C1TreeViewLine), new FrameworkPropertyMetadata(false));
			UIElement.FocusableProperty.OverrideMetadata(typeof(C1TreeViewLine), new FrameworkPropertyMetadata(false));
		}
		
		/// <summary>Initializes the model properties.</summary>
		private void InitializeModel()
		{
			// add StrokeDashArrayChanged event handler
			this.StrokeDashArrayChanged += new EventHandler<C1.WPF.Core.PropertyChangedEventArgs<System.Windows.Media.DoubleCollection>>(this.C1TreeViewLine_StrokeDashArrayChanged);
		}
		
		/// <summary>
		/// Initializes UI.
		/// </summary>
		private void InitializeUI()
		{
			// Applies the current dash array once the part exists. Earlier changes were dropped
			// because UpdateLinePart had no part to write to.
			this.UpdateLinePart();
		}
		#region ** Stroke

		/// <summary>
		/// Identifies the <see cref="Stroke"/> dependency property. For information about the property, see the <see cref="Stroke"/> property.
		/// </summary>
		public static readonly DependencyProperty StrokeProperty = 
		DependencyPropertyEx.Register<C1TreeViewLine, System.Windows.Media.Brush>("Stroke", new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black), null, (c, o, n) => 
		{
			// No change handler: nothing in this class copies Stroke to the template part, unlike
			// StrokeDashArray.
			return;
		}, null);
		
		[C1.CodeGeneration.C1DependencyProperty]
		private System.Windows.Media.Brush _stroke = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black);
		
		/// <summary>
		/// Gets or sets the Stroke property. This dependency property 
		/// indicates the brush to be used to draw the line.
		/// </summary>
		public System.Windows.Media.Brush Stroke 
		{
			get
			{
				return (System.Windows.Media.Brush)this.GetValue(StrokeProperty);
			}
			set
			{
				this.SetValue(StrokeProperty, value);
			}
		}
		#endregion

		#region ** StrokeThickness

		/// <summary>
		/// Identifies the <see cref="StrokeThickness"/> dependency property. For information about the property, see the <see cref="StrokeThickness"/> property.
		/// </summary>
		public static readonly DependencyProperty StrokeThicknessProperty = 
		DependencyPropertyEx.Register<C1TreeViewLine, double>("StrokeThickness", 1, null, (c, o, n) => 
		{
			// No change handler: as with Stroke, nothing here copies StrokeThickness to the
			// template part.
			return;
		}, null);
		
		[C1.CodeGeneration.C1DependencyProperty]
		private double _strokeThickness = 1;
		
		/// <summary>
		/// Gets or sets the line thickness
		/// </summary>
		public double StrokeThickness 
		{
			get
			{
				return (double)this.GetValue(StrokeThicknessProperty);
			}
			set
			{
				this.SetValue(StrokeThicknessProperty, value);
			}
		}
		#endregion

		#region ** StrokeDashArray

		/// <summary>
		/// Identifies the <see cref="StrokeDashArray"/> dependency property. For information about the property, see the <see cref="StrokeDashArray"/> property.
		/// </summary>
		public static readonly DependencyProperty StrokeDashArrayProperty = 
		DependencyPropertyEx.Register<C1TreeViewLine, System.Windows.Media.DoubleCollection>("StrokeDashArray", null, null, (c, o, n) => 
		{
			// This is the only property that raises an event. The handler added in InitializeModel
			// forwards the new array to the template line through UpdateLinePart.
			c.StrokeDashArrayChanged?.Invoke(c, new C1.WPF.Core.PropertyChangedEventArgs<System.Windows.Media.DoubleCollection>() 
			{ OldValue = o, NewValue = n });
			return;
		}, null);
		
		/// <summary>
		/// Gets or sets this property indentifies an <see cref="DoubleCollection"/> object.
		/// </summary>
		public System.Windows.Media.DoubleCollection StrokeDashArray 
		{
			get
			{
				return (System.Windows.Media.DoubleCollection)this.GetValue(StrokeDashArrayProperty);
			}
			set
			{
				this.SetValue(StrokeDashArrayProperty, value);
			}
		}
		/// <summary>Occurs when StrokeDashArray changed.</summary>
		public event EventHandler<C1.WPF.Core.PropertyChangedEventArgs<System.Windows.Media.DoubleCollection>> StrokeDashArrayChanged;
		#endregion
	}
}
#pragma warning restore 1591
