using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	/// <summary>
	/// A lightbox reference that stores a lightbox view, type, and view model that can be used
	/// by a lightbox collection.
	/// </summary>
	/// <seealso cref="System.Object" />
	public class Lightbox
	{
		private readonly Lightboxes _type;
		private readonly ILightboxView _lightbox;
		private readonly ILightbox _viewModel;

		public ILightboxView View
		{
			get
			{
				return _lightbox;
			}
		}

		public ILightbox ViewModel
		{
			get
			{
				return _viewModel;
			}
		}

		public Lightboxes Type
		{
			get
			{
				return _type;
			}
		}

		public Lightbox(ILightboxView view, ILightbox viewModel, Lightboxes type)
		{
			_type = type;
			_lightbox = view;
			_viewModel = viewModel;
		}
	}
}
