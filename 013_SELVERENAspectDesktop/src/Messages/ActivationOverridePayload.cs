/*
 * Message data holding two activation flags and a navigation request, set through public
 * properties.
 */
namespace SELVEREN.Aspect.Desktop.Messages
{
    public class ActivationOverridePayload
    {
        public bool ChangeSerial { get; set; }
        public bool LoadExistingLicense { get; set; }
        public NavigationRequest ReturnNavigationRequest { get; set; }
    }
}
