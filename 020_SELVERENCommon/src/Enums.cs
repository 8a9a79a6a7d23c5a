/*
 * Holds the program's build stages and, as internal enums, constant values passed to native calls:
 * Internet connection flags, device power states, and the fields of a BlendFunction.
 */
using System;

namespace SELVEREN.Common
{
    public enum BuildType
    {
        Development = 0,
        Alpha,
        Beta,
        Release,
    }

    /// <summary>
    /// As a flags enum, values combine bit by bit: a modem connection that is also configured reads
    /// as 0x01 | 0x40 = 0x41.
    /// </summary>
    [Flags]
    internal enum InternetConnectionState
    {
        Unknown = 0x00,
        INTERNET_CONNECTION_MODEM = 0x01,
        INTERNET_CONNECTION_LAN = 0x02,
        INTERNET_CONNECTION_PROXY = 0x04,
        INTERNET_RAS_INSTALLED = 0x10,
        INTERNET_CONNECTION_OFFLINE = 0x20,
        INTERNET_CONNECTION_CONFIGURED = 0x40
    }

    internal enum DevicePowerState
    {
        Unspecified = -1,
        D0 = 0,
        D1,
        D2,
        D3,
        D4,
    }

    internal enum AlphaFormat : byte
    {
        AC_SRC_ALPHA = 0x01
    }

    internal enum BlendFlags : byte
    {
        /// <summary>
        /// No flags should be set.
        /// </summary>
        Zero = 0x00
    }

    internal enum BlendOperation : byte
    {
        /// <summary>
        /// Overlay the source on the destination.
        /// </summary>
        AC_SRC_OVER = 0x00
    }

    internal enum SourceConstancAlpha : byte
    {
        Transparent = 0,
        Opaque = 255
    }
}
