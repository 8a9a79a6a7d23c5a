#pragma warning disable 1591

namespace C1.WPF.TreeView
{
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
		
		static C1TreeViewLine()
		{
			// Points the default style key at this type, so the theme style keyed to
			// C1TreeViewLine is used for it.
			System.Windows.FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(C1TreeViewLine), new FrameworkPropertyMetadata(typeof(C1TreeViewLine)));
			// Runs once per type from the static constructor, after the style key override.
			C1TreeViewLine.InitializeStatic();
		}
		
		[C1.CodeGeneration.C1DependencyProperty(OnChangedEvent=true)]
		private System.Windows.Media.DoubleCollection _strokeDashArray;
		
		#region Ctors

		/// <summary>Initializes a new instance of the <see cref="C1TreeViewLine" /> class.</summary>
		public C1TreeViewLine()
		{
			// licensing
			C1.Util.Licensing.LicenseHelper.Validate(typeof(C1TreeViewLine), this);
			
			// initialize model
			this.InitializeModel();
		}
		#endregion
		
		
		/// <summary>Releases unmanaged and - optionally - managed resources.</summary>
		/// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
		protected virtual void Dispose(bool disposing)
		{
			// Later calls are no-ops once IsDisposed is set.
			if (!this.IsDisposed)
			{
				if (disposing)
				{
					// clear template part when disposing
					if (this.IsUIInitialized)
					{
						this.IsUIInitialized = false;
					}
					// With the part gone, later dash array changes stop at the null check in
					// UpdateLinePart.
					this._elementLine = null;
				}
				
				// mark as disposed
				this.IsDisposed = true;
			}
		}
	}
}
#pragma warning restore 1591
