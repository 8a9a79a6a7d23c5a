/*
 * Shows the product details as read-only rows that a controller fills in through the view
 * interface. The OK item closes the form, and the Field Guide item hands off to the controller.
 * Construction must run InitializeComponent before Componentize, so the container that Dispose
 * releases holds the created controls.
 */
using System;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using MVCSharpCF.Core.Views;
using IView = MVCSharpCF.Core.Views.IView;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// The About dialog.
    /// </summary>
    public partial class AboutForm : MasterForm, Views.IAboutView
    {
        #region Interface IAboutView

        void Views.IAboutView.Close()
        {
            Close();
        }

        #endregion


        #region Construstor

        public AboutForm()
            : base()
        {
            // Componentize registers the fields that this call creates, so the order matters.
            InitializeComponent();
            Componentize();
        }

        #endregion


        #region Interface IAboutView

        public void CloseForm()
        {
            Close();
        }

        /// <summary>
        /// The value replaces the designer's placeholder text.
        /// </summary>
        public void SetExpiration(string expiration)
        {
            itemTextBoxExpirationDate.Text = expiration;
        }

        public void SetSerialNumber(string serialNumber)
        {
            textBoxSerialNumber.Text = serialNumber;
        }

        public void SetVersion(string version)
        {
            textBoxVersion.Text = version;
        }

        #endregion


        #region EventHandler methods

        private void OkClick(object sender, EventArgs e)
        {
            Close();
        }

        private void OnFieldGuideClick(object sender, EventArgs e)
        {
            // Field Guide does nothing until a controller is attached. Any controller that is not
            // an AboutController makes the cast throw.
            if (Controller != null)
            {
                ((AboutController)Controller).OpenFieldGuide();
            }
        }

        #endregion
    }
}
