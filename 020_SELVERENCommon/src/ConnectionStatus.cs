/*
 * Reports the boolean result of the native connected-state call, ignoring the state value passed
 * by ref.
 */
namespace SELVEREN.Common
{
    public static class ConnectionStatus
    {
        public static bool InternetConnectionActive
        {
            get
            {
                var status = InternetConnectionState.Unknown;
                var connState = NativeMethods.InternetGetConnectedState(ref status, 0);

                return connState;
            }
        }
    }
}
