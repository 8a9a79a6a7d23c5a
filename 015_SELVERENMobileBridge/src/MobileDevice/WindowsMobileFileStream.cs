/*
 * Exposes a device file as a standard Stream so it can be read and written with ordinary stream
 * APIs. Each member, including the capability flags and Length, is forwarded to the wrapped
 * RemoteFileStream through the tasker's RunTask. Every access is therefore one call through the
 * shared tasker.
 */
using System;
using System.Devices;
using System.IO;
using SELVEREN.Common.Tasks;

namespace SELVEREN.MobileBridge.MobileDevice
{
    internal sealed class WindowsMobileFileStream : Stream
    {
        private readonly RemoteFileStream _remoteFileStream;
        /// <summary>
        /// Only its RunTask is used, and this class does not dispose it.
        /// </summary>
        private readonly WindowsMobileTasker<MobileDeviceIOException> _tasker;

        internal WindowsMobileFileStream(RemoteFileStream remoteFileStream, WindowsMobileTasker<MobileDeviceIOException> tasker)
        {
            if (remoteFileStream == null)
                throw new ArgumentNullException("remoteFileStream");
            if (tasker == null)
                throw new ArgumentNullException("tasker");

            _remoteFileStream = remoteFileStream;
            _tasker = tasker;
        }

        public override bool CanRead { get { return _tasker.RunTask(() => _remoteFileStream.CanRead); } }

        public override bool CanSeek { get { return _tasker.RunTask(() => _remoteFileStream.CanSeek); } }

        public override bool CanWrite { get { return _tasker.RunTask(() => _remoteFileStream.CanWrite); } }

        public override long Length { get { return _tasker.RunTask(() => _remoteFileStream.Length); } }

        public override long Position
        {
            get { return _tasker.RunTask(() => _remoteFileStream.Position); }
            // The assignment to the remote stream also runs through RunTask; the lambda's result
            // is discarded.
            set { _tasker.RunTask(() => _remoteFileStream.Position = value); }
        }

        /// <summary>
        /// An extra member, not part of Stream, that reports the remote file's name.
        /// </summary>
        public string Name { get { return _tasker.RunTask(() => _remoteFileStream.Name); } }

        public override void Flush()
        {
            _tasker.RunTask(_remoteFileStream.Flush);
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return _tasker.RunTask(() => _remoteFileStream.Read(buffer, offset, count));
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            return _tasker.RunTask(() => _remoteFileStream.Seek(offset, origin));
        }

        public override void SetLength(long value)
        {
            _tasker.RunTask(() => _remoteFileStream.SetLength(value));
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            _tasker.RunTask(() => _remoteFileStream.Write(buffer, offset, count));
        }

        /// <summary>
        /// Disposes the remote stream on every call, whatever value disposing has.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            _tasker.RunTask(_remoteFileStream.Dispose);
        }
    }
}
