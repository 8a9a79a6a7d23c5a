using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
	/// <summary>
	/// An import file lightbox content control.
	/// </summary>
	/// <seealso cref="ILightboxView" />
	/// <seealso cref="System.Windows.Controls.UserControl" />
	/// <seealso cref="System.Windows.Markup.IComponentConnector" />
	public partial class CADfileImportLightBox : UserControl, ILightboxView
	{
		public CADfileImportLightBox()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Explicit implementation that passes the WPF DataContext to ILightboxView callers.
		/// </summary>
		object ILightboxView.DataContext
		{
			get
			{
				return DataContext;
			}
		}
	}
}
