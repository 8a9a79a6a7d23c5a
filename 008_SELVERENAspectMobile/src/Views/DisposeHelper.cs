/*
 * Extension method that frees all six VGA and standard images of a button.
 */
using Resco.Controls.OutlookControls;

namespace SELVEREN.Aspect.Mobile.Views
{
    public static class DisposeHelper
    {
        /// <summary>
        /// Each image is disposed and its property cleared, so a second call skips it and the
        /// button holds no disposed image. Calling it on a null button throws at the first property
        /// read.
        /// </summary>
        public static void DisposeImages(this ImageButton imageButton)
        {
            if (imageButton.ImageVgaDefault != null)
            {
                imageButton.ImageVgaDefault.Dispose();
                imageButton.ImageVgaDefault = null;
            }

            if (imageButton.ImageVgaDisabled != null)
            {
                imageButton.ImageVgaDisabled.Dispose();
                imageButton.ImageVgaDisabled = null;
            }

            if (imageButton.ImageVgaPressed != null)
            {
                imageButton.ImageVgaPressed.Dispose();
                imageButton.ImageVgaPressed = null;
            }

            if (imageButton.ImageDefault != null)
            {
                imageButton.ImageDefault.Dispose();
                imageButton.ImageDefault = null;
            }

            if (imageButton.ImageDisabled != null)
            {
                imageButton.ImageDisabled.Dispose();
                imageButton.ImageDisabled = null;
            }

            if (imageButton.ImagePressed != null)
            {
                imageButton.ImagePressed.Dispose();
                imageButton.ImagePressed = null;
            }
        }
    }
}
