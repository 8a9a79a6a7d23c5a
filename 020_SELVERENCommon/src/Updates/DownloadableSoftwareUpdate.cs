/*
 * Downloads an installer from a fixed address into a chosen folder and starts it. DownloadAsync
 * writes to a file with a .part suffix and renames it only when WebClient reports success, so
 * CanInstall and StartInstall see either a finished installer or none. Progress, completion and
 * error reach listeners through the three events; a cancelled download raises none of them. The
 * same downloadPath must be passed to each method, because the installer's location is derived
 * from it on every call.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Net;

namespace SELVEREN.Common.Updates
{
    /// <summary>
    /// A newer version of the software that the update server offers: its installer is downloaded
    /// into a folder and started from there.
    /// </summary>
    public class DownloadableSoftwareUpdate
    {
        /// <summary>
        /// Set only while a download runs; the completion handler disposes and clears it, so
        /// calling CancelDownloadAsync afterwards does nothing.
        /// </summary>
        private WebClient _client;

        public DownloadableSoftwareUpdate(Version version, Uri installerUri)
        {
            if (version == null)
            {
                throw new ArgumentNullException("version");
            }
            if (installerUri == null)
            {
                throw new ArgumentNullException("installerUri");
            }

            Version = version;
            InstallerUri = installerUri;
        }

        public event EventHandler<ProgressEventArgs> DownloadProgressChanged;

        public event EventHandler<EventArgs> DownloadComplete;

        public event EventHandler<ExceptionEventArgs> DownloadError;

        public Uri InstallerUri { get; private set; }

        public Version Version { get; private set; }

        /// <summary>
        /// Starts downloading the installer into the folder; the events tell progress and the end.
        /// </summary>
        public void DownloadAsync(string downloadPath)
        {
            Directory.CreateDirectory(downloadPath);
            var partialPath = GetInstallerPath(downloadPath) + ".part";
            _client = new WebClient();
            _client.DownloadProgressChanged += (sender, e) =>
            {
                // Copied to a local so that an unsubscribe between the null check and the call
                // cannot lead to invoking null.
                var handler = DownloadProgressChanged;
                if (handler != null)
                {
                    handler(this, new ProgressEventArgs(e.BytesReceived, e.TotalBytesToReceive, string.Format("Downloading version {0}...", Version)));
                }
            };
            _client.DownloadFileCompleted += (sender, e) => OnDownloadFileCompleted(e, partialPath, GetInstallerPath(downloadPath));
            _client.DownloadFileAsync(InstallerUri, partialPath);
        }

        public void CancelDownloadAsync()
        {
            if (_client != null)
            {
                _client.CancelAsync();
            }
        }

        /// <summary>
        /// Whether the installer has been downloaded into the folder.
        /// </summary>
        public bool CanInstall(string downloadPath)
        {
            return !string.IsNullOrEmpty(downloadPath) && File.Exists(GetInstallerPath(downloadPath));
        }

        /// <summary>
        /// Starts the downloaded installer; returns whether it started.
        /// </summary>
        public bool StartInstall(string downloadPath)
        {
            if (!CanInstall(downloadPath))
            {
                return false;
            }
            // UseShellExecute lets the shell open the file by its type, so a package that is not
            // an .exe also starts. Process.Start can return null when no new process is created,
            // which counts as not started. Disposing only releases the handle; the installer keeps
            // running.
            using (var process = Process.Start(new ProcessStartInfo(GetInstallerPath(downloadPath)) { UseShellExecute = true }))
            {
                return process != null;
            }
        }

        private string GetInstallerPath(string downloadPath)
        {
            // For a LocalPath of /files/App-2.1.msi and a folder of C:\Updates, this gives
            // C:\Updates\App-2.1.msi. A LocalPath ending in a slash has no file name and falls
            // back to setup.exe.
            var name = Path.GetFileName(InstallerUri.LocalPath);
            return Path.Combine(downloadPath, string.IsNullOrEmpty(name) ? "setup.exe" : name);
        }

        private void OnDownloadFileCompleted(AsyncCompletedEventArgs e, string partialPath, string installerPath)
        {
            _client.Dispose();
            _client = null;
            if (e.Cancelled)
            {
                File.Delete(partialPath);
                return;
            }
            if (e.Error != null)
            {
                File.Delete(partialPath);
                var errorHandler = DownloadError;
                if (errorHandler != null)
                {
                    errorHandler(this, new ExceptionEventArgs(e.Error));
                }
                return;
            }
            // File.Move fails when the target exists, so an installer from an earlier download is
            // removed first.
            if (File.Exists(installerPath))
            {
                File.Delete(installerPath);
            }
            File.Move(partialPath, installerPath);
            var handler = DownloadComplete;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }
    }
}
