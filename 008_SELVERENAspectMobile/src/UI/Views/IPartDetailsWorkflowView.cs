using MVCSharpCF.Core.Views;

namespace SELVEREN.Aspect.Mobile.UI.Views
{
    /// <summary>
    /// defines the contract that must be fulfilled by the view.
    /// </summary>
    public interface IPartDetailsWorkflowView : IUserNotifiable, IView
    {
        /// <summary>
        /// Gets or sets the Part label.
        /// </summary>
        string PartLabel { get;  set; }


        ///<summary>
        /// Close the view.
        ///</summary>  
        void Close();

        /// <summary>
        /// Sets the state of the Save button.  False is Disabled, True is Enabled.
        /// </summary>
        /// <param name="enabled">New state for the Save button.</param>
        /// <remarks>Manipulates the Enabled property of the Save button.</remarks>
        void SetSaveEnabledState(bool enabled);

        /// <summary>
        /// Sets the state and completion status of the MapIt button.
        /// </summary>
        ///  <param name="enabled">If the button is enabled</param>
        ///  <param name="filledIn">If the current part has a valid shape property</param>
        /// <remarks>Manipulates the Enabled and BackColor properties of the MapIt button.</remarks>
        void SetMapItState(bool enabled, bool filledIn);

        /// <summary>
        /// Sets the state and completion status of the Additional Information button.
        /// </summary>
        ///  <param name="enabled">If the button is enabled</param>
        ///  <param name="filledIn">If the additional info is filled in</param>
        /// <remarks>Manipulates the Enabled and BackColor properties of the Additional Information button.</remarks>
        void SetAdditionalInfoState(bool enabled, bool filledIn);

        /// <summary>
        /// Sets the state and completion status of the Capture Image button.
        /// </summary>
        ///  <param name="enabled">If the button is enabled</param>
        ///  <param name="filledIn">If the capture image is yet filled in</param>
        /// /// <remarks>Manipulates the Enabled and BackColor properties of the Capture Image button.</remarks>
        void SetCaptureImageState(bool enabled, bool filledIn);

        /// <summary>
        /// Sets the state and completion status of the Capture Coverage button.
        /// </summary>
        ///  <param name="enabled">If the button is enabled</param>
        ///  <param name="filledIn">If the capture Coverage is yet filled in</param>
        void SetCaptureCoverageState(bool enabled, bool filledIn);

        /// <summary>
        /// sets the text to be shown on the Map It or Edit Coverage Buttons
        /// </summary>
        /// <param name="mapItButtonText">Map It</param>
        /// <param name="coverageText">Coverage XXX ft</param>
        void SetMapItButtonText(string mapItButtonText, string coverageText);
        /// <summary>
        /// sets the current focus onto the label text box
        /// </summary>
        void FocusOnLabel();
        /// <summary>
        /// sets the enabled state of the input panel and all controls on it
        /// </summary>
        /// <param name="enabled"></param>
        void SetInputPanelEnabledState(bool enabled);
    }
}
