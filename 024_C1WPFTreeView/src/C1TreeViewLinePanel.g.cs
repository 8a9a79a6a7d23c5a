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
	using System.Windows.Threading;
	using System.Windows.Resources;
	using System.Windows.Markup;
	using System.Windows.Media.Animation;
	using C1.WPF.Core;
	using C1.WPF.TreeView;
	using C1.Util.Licensing;
	
	
	public partial class C1TreeViewLinePanel : System.Windows.Controls.Canvas, System.IDisposable
	{
		
		static C1TreeViewLinePanel()
		{
			Control.DefaultStyleKeyProperty.OverrideMetadata(typeof(C1TreeViewLinePanel), new FrameworkPropertyMetadata(typeof(C1TreeViewLinePanel)));
			C1TreeViewLinePanel.InitializeStatic();
		}
	}
}
#pragma warning restore 1591
