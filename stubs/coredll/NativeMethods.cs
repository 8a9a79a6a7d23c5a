// Stand-in for the Windows CE platform DLLs (coredll, aygshell, wininet, kernel32) that
// SELVEREN.Common calls: compiled into SELVEREN.Common in place of its NativeMethods binding class.
// The device is a plain machine that is always on: power calls succeed and no power change is ever
// signalled; the device id is derived from this machine's name; the connection state is the
// machine's network state.
using System;
using System.Linq;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace SELVEREN.Common
{
    internal static class NativeMethods
    {
        private const uint WaitTimeout = 0x102;
        private const uint PowerStateOn = 0x00010000;
        private static readonly IntPtr Handle = new IntPtr(1);

        internal static long GetVolumeInformation(string pathName, StringBuilder volumeNameBuffer, uint volumeNameSize,
            ref uint volumeSerialNumber, ref uint maximumComponentLength, ref uint fileSystemFlags,
            StringBuilder fileSystemNameBuffer, uint fileSystemNameSize)
        {
            volumeSerialNumber = BitConverter.ToUInt32(Hash(Environment.MachineName + pathName), 0);
            maximumComponentLength = 255;
            return 1;
        }

        internal static void SHIdleTimerReset()
        {
        }

        internal static int SetPowerRequirement(string DeviceName, DevicePowerState State, uint dwDeviceFlags, string Name, UInt64 Reserved)
        {
            return 1;
        }

        /// <summary>
        /// Fills the id with a hash of this machine's name and the application salt, as the device
        /// hashes its own id with the salt.
        /// </summary>
        internal static int GetDeviceUniqueID(byte[] applicationSalt, int applicationSaltSize, int idVersion, byte[] id, out UInt32 idSize)
        {
            var hash = Hash(Environment.MachineName).Concat(applicationSalt.Take(applicationSaltSize)).ToArray();
            using (var sha = SHA1.Create())
            {
                hash = sha.ComputeHash(hash);
            }
            var count = Math.Min(id.Length, hash.Length);
            Array.Copy(hash, id, count);
            idSize = (uint)count;
            return 0;
        }

        internal static IntPtr CreateMsgQueue(string name, ref MsgQOptions options)
        {
            return Handle;
        }

        internal static IntPtr RequestPowerNotifications(IntPtr hMsgQ, uint Flags)
        {
            return Handle;
        }

        internal static uint StopPowerNotifications(IntPtr handle)
        {
            return 0;
        }

        internal static uint GetSystemPowerState(StringBuilder pBuffer, uint Length, out uint pFlags)
        {
            pBuffer.Length = 0;
            pBuffer.Append("on");
            pFlags = PowerStateOn;
            return 0;
        }

        internal static bool CloseMsgQueue(IntPtr handle)
        {
            return true;
        }

        internal static bool ReadMsgQueue(IntPtr hMsgQ, byte[] lpBuffer, uint cbBufSize, ref uint lpNumRead, int dwTimeout, ref uint pdwFlags)
        {
            lpNumRead = 0;
            return false;
        }

        /// <summary>
        /// No power message ever arrives: waits out the timeout.
        /// </summary>
        internal static uint WaitForSingleObject(IntPtr handle, uint wait)
        {
            Thread.Sleep(wait == uint.MaxValue ? Timeout.Infinite : (int)wait);
            return WaitTimeout;
        }

        internal static bool InternetGetConnectedState(ref InternetConnectionState lpdwFlags, int dwReserved)
        {
            var connected = NetworkInterface.GetIsNetworkAvailable();
            lpdwFlags = connected ? InternetConnectionState.INTERNET_CONNECTION_LAN : InternetConnectionState.INTERNET_CONNECTION_OFFLINE;
            return connected;
        }

        internal static void SystemIdleTimerReset()
        {
        }

        /// <summary>
        /// Device contexts of this platform cannot be blended: the destination is left as it is.
        /// </summary>
        internal static int AlphaBlend(IntPtr hdcDest, int xDest, int yDest, int cxDest, int cyDest, IntPtr hdcSource,
            int xSrc, int ySrc, int cxSrc, int cySrc, BlendFunction blendFunction)
        {
            return 0;
        }

        private static byte[] Hash(string text)
        {
            using (var sha = SHA1.Create())
            {
                return sha.ComputeHash(Encoding.UTF8.GetBytes(text ?? string.Empty));
            }
        }
    }
}
