/*
 * Reports the screen's orientation and display density and can rotate the screen back to portrait.
 * Both values are read from system settings and form scaling on every access, not cached. Because
 * it derives from UserNotifiableForm, it also carries that class's message-box prompts.
 */
using System;
using Microsoft.WindowsCE.Forms;
using System.Drawing;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
	/// <summary>
	/// Main form for the application decked out with all of the goodies available
    /// for mobile devices.
	/// </summary>
	public class MasterForm : UserNotifiableForm
	{
        #region Properties

        /// <summary>
        /// Recomputed from SystemSettings on each read. Upright (Angle0) and upside-down (Angle180)
        /// both count as portrait, so only Angle90 and Angle270 give Landscape.
        /// </summary>
        public Orientation Orientation
        {
            get
            {
                ScreenOrientation screenOrientation;
                screenOrientation = SystemSettings.ScreenOrientation;

                if (screenOrientation == ScreenOrientation.Angle0 || screenOrientation == ScreenOrientation.Angle180)
                    return Orientation.Portrait;
                
                return Orientation.Landscape;
            }
        }

        public Resolution Resolution
        {
            get
            {
                SizeF size = this.CurrentAutoScaleDimensions;

                // Only auto-scale dimensions of exactly 192 by 192 count as VGA. Any other value,
                // such as 96 by 96, falls through to QVGA.
                if (size.Width == 192F && CurrentAutoScaleDimensions.Height == 192F)
                    return Resolution.VGA;
                
                return Resolution.QVGA;
            }
        }

        #endregion

        #region Methods

        public void ForcePortrait()
        {
            try
            {
                // Rotates only when the screen is not already portrait, so an Angle180 screen
                // stays upside down. A failed write is logged with its message and swallowed, not
                // rethrown.
                if (Orientation != Orientation.Portrait)
                    SystemSettings.ScreenOrientation = ScreenOrientation.Angle0;
            }
            catch (Exception e)
            {
                ErrorLogger.Error(e.Message, e);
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
