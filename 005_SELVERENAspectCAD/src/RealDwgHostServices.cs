using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using SELVEREN.Aspect.Properties;

namespace SELVEREN.Aspect.CAD
{
    /// <summary>
    /// Host services the drawing engine calls back into for file lookup, web cache access and
    /// passwords.
    /// </summary>
    internal class RealDwgHostServices : HostApplicationServices
    {
        #region remote file search

        [DllImport("wininet.dll", SetLastError = true, CharSet = CharSet.Auto)]
        private static extern IntPtr RetrieveUrlCacheEntryStream(
            [MarshalAs(UnmanagedType.LPTStr)] string lpszUrlName,
            IntPtr lpcacheentryinfo, ref UInt32 lpcbCacheEntryInfo,
            [MarshalAs(UnmanagedType.Bool)] bool fRandomRead, UInt32 dwReserved);

        [DllImport("wininet.dll", CharSet = CharSet.Auto)]
        private static extern IntPtr ReadUrlCacheEntryStream(
            IntPtr hUrlCacheStream, UInt32 dwLocation,
            IntPtr lpBuffer, out UInt32 lpdwLen, UInt32 dwReserved);

        [DllImport("wininet.dll", CharSet = CharSet.Auto)]
        private static extern IntPtr FindFirstUrlCacheEntry(
            [MarshalAs(UnmanagedType.LPTStr)] string urlsearchpattern,
            IntPtr lpfirstcacheentryinfo, ref Int32 lpdwfirstcacheentryinfobuffersize);

        [DllImport("wininet.dll", SetLastError = true, CharSet = CharSet.Auto)]
        private static extern Boolean GetUrlCacheEntryInfo(
            [MarshalAs(UnmanagedType.LPTStr)] string lpszurlname,
            IntPtr lpcacheentryinfo, ref int lpdwcacheentryinfobuffersize);

        /// <summary>
        /// Managed copy of the cache entry record; field order and sizes must match the native
        /// layout because it is read with PtrToStructure.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        struct internet_cache_entry_info
        {
            public Int32 dwstructsize;
            public IntPtr lpszsourceurlname;
            public IntPtr lpszlocalfilename;
            public Int32 cacheentrytype;
            public Int32 dwusecount;
            public Int32 dwhitrate;
            public Int32 dwsizelow;
            public Int32 dwsizehigh;
            public System.Runtime.InteropServices.ComTypes.FILETIME lastmodifiedtime;
            public System.Runtime.InteropServices.ComTypes.FILETIME expiretime;
            public System.Runtime.InteropServices.ComTypes.FILETIME lastaccesstime;
            public System.Runtime.InteropServices.ComTypes.FILETIME lastsynctime;
            public IntPtr lpheaderinfo;
            public int dwheaderinfosize;
            public IntPtr lpszfileextension;
            public int dwexemptdelta;
        }

        /// <summary>
        /// Static, so entries from every host instance and every drawing are kept for the life of
        /// the process and used by GetUrl.
        /// </summary>
        static List<internet_cache_entry_info> _remoteFiles = new List<internet_cache_entry_info>();

        #endregion


        #region DWG Backend Host Application Services Implementation

        // Returns the registry root key for the product this Services object represents. <= This key is needed for DWGMGD to get access to local settings (path to .dll)
        public override string RegistryProductRootKey
        {
            // The engine reads this registry key to find its local settings, such as library
            // paths.
            get { return string.Format("ObjectDBX\\R18.1"); }
        }

        //Returns the company name for the host application.
        public override string CompanyName
        {
            get { return "Northwind Instruments"; }
        }

        // Returns the application name of the Services ("Product") object.
        public override string Product
        {
            get { return Resources.ProductName; }
        }

        // Returns the program name.
        public override string Program
        {
            get { return Resources.ProductSubName; }
        }
        #endregion


        #region DWG FindFile
        // Returns the fully qualified file name for a given filename and directory and hint.
        public override string FindFile(string fileName, Database database, FindFileHint hint)
        {
            //check the fileName passed-in, see if it has an extension or not
            if (!fileName.Contains("."))
            {
                string extension = "";
                switch (hint)
                {
                    case FindFileHint.CompiledShapeFile:
                        extension = ".shx";
                        break;

                    case FindFileHint.TrueTypeFontFile:
                        extension = ".ttf";
                        break;

                    case FindFileHint.XRefDrawing:
                        extension = ".dwg";
                        break;

                    case FindFileHint.ArxApplication:
                        extension = ".dbx";
                        break;

                    case FindFileHint.FontMapFile:
                        extension = ".fmp";
                        break;
                }

                //error
                if (extension.Length == 0)
                {
                    System.Windows.Forms.MessageBox.Show("Need to handle this.");
                }

                fileName = fileName + extension;
            }

            // Returns an empty string when no search location has the file.
            return this.SearchPath(new FileInfo(fileName));
        }

        /// <summary>
        /// Looks for the file at its own path, then in the assembly directory, the shared Autodesk directory,
        /// the assembly's Fonts directory and the system Fonts directory.
        /// </summary>
        /// <param name="fileName"> file name</param>
        /// <returns>Path to file if found else returns empty string. </returns>
        private string SearchPath(FileInfo fileName)
        {
            if (fileName.Exists)
            {
                return fileName.FullName;
            }
            else
            {
                // Only the bare name is kept from here on; any folder in the original path is
                // dropped.
                fileName = new FileInfo(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), fileName.Name));
                if (fileName.Exists)
                {
                    return fileName.FullName;
                }
                else
                {
                    // Built from the ProgramFiles variable, so in a 32-bit process on 64-bit
                    // Windows this points at the x86 Program Files folder.
                    fileName = new FileInfo(Path.Combine(Path.Combine(Environment.GetEnvironmentVariable("ProgramFiles"), "Common Files\\Autodesk Shared"), fileName.Name));
                    if (fileName.Exists)
                    {
                        return fileName.FullName;
                    }
                    else
                    {
                        fileName = new FileInfo(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + Path.DirectorySeparatorChar + "Fonts", fileName.Name));
                        if (fileName.Exists)
                        {
                            return fileName.FullName;
                        }
                        else
                        {
                            fileName = new FileInfo(Path.Combine(Environment.GetEnvironmentVariable("SystemRoot") + Path.DirectorySeparatorChar + "Fonts", fileName.Name));
                            if (fileName.Exists)
                            {
                                return fileName.FullName;
                            }
                        }
                    }
                }
            }
            return "";
        }
        #endregion


        #region DWG External Reference Management

        // Downloads a URL-based file and returns the full path and file name of the local file to which it was downloaded.
        public override string GetRemoteFile(Uri url, bool ignoreCache)
        {
            // The first call passes a null buffer only to learn the required size in dwBuffer.
            Int32 dwBuffer = 0;
            Int32 dwEntrySize = 0;
            IntPtr pcei = IntPtr.Zero;
            FindFirstUrlCacheEntry(null, IntPtr.Zero, ref dwBuffer);
            dwEntrySize = dwBuffer;
            // The buffer is sized from the first cache entry, not from the entry for this URL, and
            // GetUrlCacheEntryInfo's result is not checked.
            pcei = Marshal.AllocHGlobal(dwEntrySize);

            // this will get us the cache entry info
            GetUrlCacheEntryInfo(url.AbsoluteUri, pcei, ref dwBuffer);
            // The struct keeps raw pointers into pcei, so the strings read from _remoteFiles later
            // depend on that memory still holding the entry.
            internet_cache_entry_info ice = (internet_cache_entry_info)Marshal.PtrToStructure(pcei, typeof(internet_cache_entry_info));

            // lets read some of the info and save it to a file because they are pretty long.
            string localName = Marshal.PtrToStringUni(ice.lpszlocalfilename);


            // used to remove the remote url/source from the search list
            bool foundEntry = false;
            // At most one entry is stored per source URL, compared without regard to case; a
            // repeat request replaces the stored entry.
            for (int i = 0; i < _remoteFiles.Count; i++)
            {
                if (string.Compare(Marshal.PtrToStringUni(_remoteFiles[i].lpszsourceurlname), url.AbsoluteUri, true) == 0)
                {
                    _remoteFiles[i] = ice;
                    foundEntry = true;
                    break;
                }
            }
            if (!foundEntry)
            {
                _remoteFiles.Add(ice);
            }
            return localName;
        }

        // Determines whether the given filePath is a valid URL.
        public override bool IsUrl(string filePath)
        {
            // Only absolute strings pass, so plain relative paths do not count as URLs here.
            return Uri.IsWellFormedUriString(filePath, UriKind.Absolute);
        }

        // Returns the source URL that was used to get the given local file during a call to GetRemoteFile. 
        public override Uri GetUrl(string localFile)
        {
            // Reverse lookup of GetRemoteFile: local path to source URL, compared without regard
            // to case.
            foreach (internet_cache_entry_info fileEntry in _remoteFiles)
            {
                if (string.Compare(Marshal.PtrToStringUni(fileEntry.lpszlocalfilename), localFile, true) == 0)
                {
                    return new Uri(Marshal.PtrToStringUni(fileEntry.lpszsourceurlname));
                }
            }

            // A local file with no entry gives no result.
            return null;
        }
        #endregion


        #region DWG PasswordForm Handling

        // Returns the operator-supplied password for protected objects.
        public override string GetPassword(string dwgName, PasswordOptions options)
        {
            // A modal dialog blocks the engine until the user closes it; whatever is in the text
            // box is returned, even when the dialog is cancelled.
            PasswordForm passDialog = new PasswordForm();
            passDialog.drawingPath.Text = dwgName;
            passDialog.ShowDialog();
            return passDialog.textBox1.Text;
        }
        #endregion
    }
}
