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
	using System.Windows.Media.Effects;
	using System.Windows.Shapes;
	using System.Windows.Threading;
	using System.Windows.Resources;
	using System.Windows.Markup;
	using System.Windows.Media.Animation;
	using C1.WPF.Core;
	using C1.WPF.TreeView;
	using C1.Util.Licensing;
	
	
	public partial class C1TreeViewLine : System.Windows.Controls.Control, System.IDisposable
	{
		
		/// <summary>Overridden. Finalizer.</summary>
		~C1TreeViewLine()
		{
			this.Dispose(false);
		}
		
		/// <summary>
		/// Must override in C# code if the widget contains template parts and shall work when compiled to XAML with MC
		/// </summary>
		public override void OnApplyTemplate()
		{
			bool isUIInitialized = this.IsUIInitialized;
			base.OnApplyTemplate();
			this.IsUIInitialized = true;
			
			// initialize parts
			this._elementLine = this.GetTemplateChild("Line") as Shape;
			
			// update UI
			this.InitializeUI();
		}
		
		/// <summary>
		/// Gets a value indicating whether this instance is disposed.
		/// </summary>
		public bool IsDisposed { get; private set; }

		/// <summary>
		/// Releases the unmanaged resources used by the <see cref="C1TreeViewLine" /> and optionally releases the managed resources.
		/// </summary>
		public void Dispose()
		{
			this.Dispose(true);
			System.GC.SuppressFinalize(this);
		}
	}
}
#pragma warning restore 1591
