/*
 * Hands a fixed list of image attributes to a picture view.
 */
using System;
using System.Collections.Generic;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Mobile.UI.Views;
using MVCSharpCF.Core;
using MVCSharpCF.Core.Attributes;

namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
    public class PictureViewController : ControllerBase
    {
        private readonly List<ImageAttribute> _images;

        public override MVCSharpCF.Core.Views.IView View
        {
            get { return base.View; }
            set
            {
                base.View = value;
                base.View.Controller = this;
            }
        }

        public PictureViewController(List<ImageAttribute> images)
        {
            if (images == null)
                throw new ArgumentNullException("images");

            // The list is kept by reference, not copied, so later changes made by the caller show
            // up in the view.
            _images = images;
        }

        /// <summary>
        /// Throws InvalidCastException unless the assigned view is a PictureViewForm.
        /// </summary>
        public void LoadImageIntoView()
        {
            ((PictureViewForm)View).LoadImages(_images);
        }

        public void DeleteImage(object index)
        {
            
        }
    }
}
