/*
 * Wraps a server response byte array and reads it in order. Construction checks the leading 32-bit
 * error code. The Read methods then advance a shared cursor, and a ServerBinaryReader can take
 * over the unread remainder.
 */
#region using

using System;
using System.IO;

using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;

#endregion

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    internal sealed class RequestResponse
    {
        internal RequestResponse(byte[] data)
        {
            Data = data;
            // Validate consumes the first four bytes, so after construction CurrentPosition is 4
            // and later reads start just past the error code.
            Validate();
        }
        
        internal byte[] Data { get; private set; }

        internal int CurrentPosition { get; private set; }

        internal int CurrentLength { get { return Data.Length - CurrentPosition; } }

        internal int DataSize { get { return Data == null ? 0 : Data.Length; } }

        private void Validate()
        {
            if (Data == null)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidServerResponse);
            else
            {
                // A non-zero code aborts construction with a RequestException, so a constructed
                // instance always began with NoError.
                RequestErrorCode errorCode = (RequestErrorCode)ReadInt32();
                if (errorCode != RequestErrorCode.NoError)
                    throw new RequestException(errorCode);
            }
        }

        internal ServerBinaryReader CreateCurrentPositionReader(CacheVersion version)
        {
            // The reader views only the unread bytes. For example, with 100 bytes at position 4 it
            // covers offsets 4 to 99, and reading through it does not move CurrentPosition.
            return new ServerBinaryReader(new MemoryStream(Data, CurrentPosition, Data.Length - CurrentPosition), version);
        }
        
        internal byte ReadByte()
        {
            var value = Data[CurrentPosition];
            CurrentPosition++;
            return value;
        }

        internal int ReadInt32()
        {
            var value = BitConverter.ToInt32(Data, CurrentPosition);
            // The cursor advances by 4. If fewer than 4 bytes remain, BitConverter throws instead.
            CurrentPosition += sizeof(int);
            return value;
        }

        internal ulong ReadUInt64()
        {
            var value = BitConverter.ToUInt64(Data, CurrentPosition);
            CurrentPosition += sizeof(ulong);
            return value;
        }
    }
}
