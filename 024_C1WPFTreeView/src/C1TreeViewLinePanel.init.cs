#pragma warning disable 1591

namespace C1.WPF.TreeView
{
	using System;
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
	
	
	public partial class C1TreeViewLinePanel : System.Windows.Controls.Canvas
	{
		
		#region Ctors

		/// <summary>Initializes a new instance of the <see cref="C1TreeViewLinePanel" /> class.</summary>
		public C1TreeViewLinePanel()
		{
			// licensing
			C1.Util.Licensing.LicenseHelper.Validate(typeof(C1TreeViewLinePanel), this);
			
		}
		#endregion
		
		/// <summary>Must override in C# code if the widget contains template parts and shall work when compiled to XAML with MC</summary>
		public override void OnApplyTemplate()
		{
			bool isUIInitialized = this.IsUIInitialized;
			base.OnApplyTemplate();
			// Marks the panel as templated. Dispose(true) clears the flag again.
			this.IsUIInitialized = true;
		}
		
		/// <summary>Releases unmanaged and - optionally - managed resources.</summary>
		/// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
		protected virtual void Dispose(bool disposing)
		{
			// Repeated calls do nothing once IsDisposed is set.
			if (!this.IsDisposed)
			{
				if (disposing)
				{
					// clear template part when disposing
					if (this.IsUIInitialized)
					{
						// The panel holds no template part, so clearing this flag is the only
						// managed cleanup.
						this.IsUIInitialized = false;
					}
				}
				
				// mark as disposed
				this.IsDisposed = true;
			}
		}
		
		/// <summary>
		/// Sets the static properties.
		/// </summary>
		private static void InitializeStatic()
		{
			// Stretching in both directions makes the render size, and so the line height set in
			// Refresh, follow the space the container gives the panel.
			FrameworkElement.HorizontalAlignmentProperty.OverrideMetadata(typeof(C1TreeViewLinePanel), new FrameworkPropertyMetadata(HorizontalAlignment.Stretch));
			FrameworkElement.VerticalAlignmentProperty.OverrideMetadata(typeof(C1TreeViewLinePanel), new FrameworkPropertyMetadata(VerticalAlignment.Stretch));
			// Not focusable, so keyboard navigation passes over the line panel.
			UIElement.FocusableProperty.OverrideMetadata(typeof(C1TreeViewLinePanel), new FrameworkPropertyMetadata(false));
		}
		#region ** LineStroke

		/// <summary>
		/// Identifies the <see cref="LineStroke"/> dependency property. For information about the property, see the <see cref="LineStroke"/> property.
		/// </summary>
		public static readonly DependencyProperty LineStrokeProperty = 
		DependencyPropertyEx.Register<C1TreeViewLinePanel, System.Windows.Media.Brush>("LineStroke", new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black), null, (c, o, n) => 
		{
			// No change handler is needed. Existing lines pick up a new LineStroke through the
			// Stroke binding made in Refresh.
			return;
		}, null);
		
		[C1.CodeGeneration.C1DependencyProperty]
		private System.Windows.Media.Brush _lineStroke = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black);
		
		/// <summary>
		/// Gets or sets the Stroke property. This dependency property indicates the brush to be used to draw the lines.
		/// </summary>
		public System.Windows.Media.Brush LineStroke 
		{
			get
			{
				return (System.Windows.Media.Brush)this.GetValue(LineStrokeProperty);
			}
			set
			{
				this.SetValue(LineStrokeProperty, value);
			}
		}
		#endregion

		#region ** LineThickness

		/// <summary>
		/// Identifies the <see cref="LineThickness"/> dependency property. For information about the property, see the <see cref="LineThickness"/> property.
		/// </summary>
		public static readonly DependencyProperty LineThicknessProperty = 
		DependencyPropertyEx.Register<C1TreeViewLinePanel, double>("LineThickness", 1, null, (c, o, n) => 
		{
			// Existing lines pick up a new LineThickness through the StrokeThickness binding made
			// in Refresh.
			return;
		}, null);
		
		[C1.CodeGeneration.C1DependencyProperty]
		private double _lineThickness = 1;
		
		/// <summary>
		/// Gets or sets the thickness of the lines.
		/// </summary>
		public double LineThickness 
		{
			get
			{
				return (double)this.GetValue(LineThicknessProperty);
			}
			set
			{
				this.SetValue(LineThicknessProperty, value);
			}
		}
		#endregion

		#region ** LineDashArray

		/// <summary>
		/// Identifies the <see cref="LineDashArray"/> dependency property. For information about the property, see the <see cref="LineDashArray"/> property.
		/// </summary>
		public static readonly DependencyProperty LineDashArrayProperty = 
		DependencyPropertyEx.Register<C1TreeViewLinePanel, System.Windows.Media.DoubleCollection>("LineDashArray", null, null, (c, o, n) => 
		{
			// Reaches the line through its StrokeDashArray binding. That change raises
			// StrokeDashArrayChanged, which updates the template line.
			return;
		}, null);
		
		[C1.CodeGeneration.C1DependencyProperty]
		private System.Windows.Media.DoubleCollection _lineDashArray;
		
		/// <summary>
		/// Gets or sets the dash pattern that defines the line
		/// </summary>
		public System.Windows.Media.DoubleCollection LineDashArray 
		{
			get
			{
				return (System.Windows.Media.DoubleCollection)this.GetValue(LineDashArrayProperty);
			}
			set
			{
				this.SetValue(LineDashArrayProperty, value);
			}
		}
		#endregion

		#region ** LineStyle

		/// <summary>
		/// Identifies the <see cref="LineStyle"/> dependency property. For information about the property, see the <see cref="LineStyle"/> property.
		/// </summary>
		public static readonly DependencyProperty LineStyleProperty = 
		DependencyPropertyEx.Register<C1TreeViewLinePanel, System.Windows.Style>("LineStyle", null, null, (c, o, n) => 
		{
			// Bound to the line's Style in Refresh, so a new style applies to the existing line
			// without recreating it.
			return;
		}, null);
		
		[C1.CodeGeneration.C1DependencyProperty]
		private System.Windows.Style _lineStyle;
		
		/// <summary>
		/// Gets or sets this property indentifies a <see cref="Style"/> object.
		/// </summary>
		public System.Windows.Style LineStyle 
		{
			get
			{
				return (System.Windows.Style)this.GetValue(LineStyleProperty);
			}
			set
			{
				this.SetValue(LineStyleProperty, value);
			}
		}
		#endregion

		#region ** IsDisposed

		/// <summary>
		/// Gets a value indicating whether this instance is disposed.
		/// </summary>
		public bool IsDisposed { get; private set; }

		/// <summary>
		/// Releases the unmanaged resources used by the <see cref="C1TreeViewLinePanel" /> and optionally releases the managed resources.
		/// </summary>
		public void Dispose()
		{
			this.Dispose(true);
			// Disposal has already run, so the finalizer is skipped.
			System.GC.SuppressFinalize(this);
		}
		#endregion

		#region ** Destructor

		/// <summary>Overridden. Finalizer.</summary>
		~C1TreeViewLinePanel()
		{
			// Runs only when Dispose() was never called. Passing false skips the managed branch
			// and only marks the instance disposed.
			this.Dispose(false);
		}
		#endregion
	}
}
#pragma warning restore 1591
