using System;
using System.Drawing;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using SELVEREN.Common.Logging;
using Microsoft.WindowsCE.Forms;

namespace SELVEREN.Aspect.Mobile.Views
{
    /// <summary>
    /// A class for an orientation aware form.
    /// </summary>
    /// <seealso cref="BindingForm"/>
    public class OrientationAwareForm : BindingForm
    {
        /// <summary>
        /// The Compact Framework creates a form's window when the form is made, and the views
        /// invoke on their controls from then on; the window is created here as well.
        /// </summary>
        public OrientationAwareForm()
        {
            CreateHandle();
        }

        #region Properties

        /// <summary>
        /// Gets the device's current orientation.
        /// </summary>
        /// <value>The orientation.</value>
        public Orientation Orientation
        {
            get
            {
                ScreenOrientation current = SystemSettings.ScreenOrientation;

                // Upright and upside-down (0° and 180°) count as portrait. Every other angle
                // counts as landscape.
                return current == ScreenOrientation.Angle0 || current == ScreenOrientation.Angle180 ? Orientation.Portrait : Orientation.Landscape;
            }
        }

        /// <summary>
        /// Gets the device's current resolution.
        /// </summary>
        /// <value>The resolution.</value>
        public Resolution Resolution
        {
            get
            {
                SizeF dimensions = CurrentAutoScaleDimensions;

                // Only 192×192 auto-scale dimensions count as VGA. Every other DPI is reported as
                // QVGA.
                return dimensions.Width == 192 && CurrentAutoScaleDimensions.Height == 192 ? Resolution.VGA : Resolution.QVGA;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Ensures the form is being displayed in Portrait.
        /// </summary>
        public void ForcePortrait()
        {
            try
            {
                // The screen is rotated only when it is not already in portrait. A 180° screen
                // counts as portrait, so it is left as it is.
                if (Orientation != Orientation.Portrait)
                    SystemSettings.ScreenOrientation = ScreenOrientation.Angle0;
            }
            catch (Exception ex)
            {
                // A failed rotation is logged and not rethrown, so the form still opens in its
                // current orientation.
                ErrorLogger.Error(ex.Message, ex);
            }
        }

        public void ResizeAttempt()
        {
            
        }
        #endregion

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // MasterForm
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
            this.ClientSize = new System.Drawing.Size(240, 294);
            this.Name = "MasterForm";
            this.ResumeLayout(false);
        }
    }
}
