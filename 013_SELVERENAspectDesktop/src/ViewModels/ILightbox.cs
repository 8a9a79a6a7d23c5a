/*
 * A lightbox that loads from a bundle and can request being hidden.
 */
using System;
using System.Collections.Generic;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
	public interface ILightbox
	{
		event EventHandler<LightboxHideEventArgs> HideRequested;
		void OnLightboxLoad(Dictionary<string, object> bundle);
	}
}
