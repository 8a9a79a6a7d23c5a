/*
 * Wraps a raw server reply as a byte array with a forward-only read cursor. The constructor
 * validates at once: a null array throws InvalidOperationException. Otherwise the first four bytes
 * are read as an error code, and any value other than NoError throws RequestException. After that
 * the cursor sits at offset 4, ready for the payload. Callers read values in order or hand the
 * remaining bytes to a ServerBinaryReader.
 */
using System;
using System.IO;
using ESRI.ArcGIS.Mobile.Exceptions;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    internal sealed class RequestResponse
    {
        private byte[] m_data;
        /// <summary>
        /// Offset of the next unread byte; only the Read methods advance it.
        /// </summary>
        private int m_position;

        internal RequestResponse(byte[] data)
        {
            m_data = data;
            Validate();
        }

        internal byte[] Data
        {
            get
            {
                return m_data;
            }
        }

        internal int CurrentPosition
        {
            get
            {
                return m_position;
            }
        }

        /// <summary>
        /// Bytes left to read; for example, a 20-byte reply after validation gives 20 - 4 = 16.
        /// </summary>
        internal int CurrentLength
        {
            get
            {
                return DataSize - m_position;
            }
        }

        /// <summary>
        /// Returns 0 for a null array, although the constructor already rejects null input.
        /// </summary>
        internal int DataSize
        {
            get
            {
                if (m_data != null)
                {
                    return m_data.Length;
                }
                return 0;
            }
        }

        private void Validate()
        {
            if(m_data == null)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_InvalidServerResponse);
            }
            
            // This read moves the cursor from 0 to 4, so payload reads start after the error code.
            RequestErrorCode errorCode = (RequestErrorCode)ReadInt32();
            if (errorCode != RequestErrorCode.NoError)
            {
                throw new RequestException(errorCode);
            }
        }

        internal ServerBinaryReader CreateCurrentPositionReader(CacheVersion version)
        {
            // The stream wraps the same array from the current offset to the end. Reading from it
            // does not move m_position.
            return new ServerBinaryReader(new MemoryStream(this.m_data, this.m_position, this.m_data.Length - this.m_position), version);
        }

        internal byte ReadByte()
        {
            // No explicit bounds check: reading past the end throws the array's
            // IndexOutOfRangeException.
            byte returnValue = m_data[m_position];
            m_position += 1;
            return returnValue;
        }

        internal int ReadInt32()
        {
            // BitConverter uses the machine's byte order. Each call advances the cursor by four,
            // so offset 4 becomes 8.
            int returnValue = BitConverter.ToInt32(m_data, m_position);
            m_position += 4;
            return returnValue;
        }

        internal ulong ReadUInt64()
        {
            // Reads eight bytes in machine byte order and advances the cursor by eight.
            ulong returnValue = BitConverter.ToUInt64(m_data, m_position);
            m_position += 8;
            return returnValue;
        }
    }
}
