using System;
using System.Data.SqlServerCe;
using System.IO;
using Ionic.Zip;

namespace SELVEREN.Aspect.Symbology
{
	/// <summary>
	/// Extractor for the simple IconPack.zip file.
	/// </summary>
	public static class IconPackExtractor
	{
		public const string IconPackExtractSwitch = "ipextract";
		public const string IconPackRemoveSwitch = "ipremove";

		/// <summary>
		/// Extracts the IconPack to the IconPack folder.
		/// </summary>
		public static void ExtractIconPack( )
		{
			ExtractIconPack( Locations.IconPackZipFile, Locations.IconPack );
		}

		/// <summary>
		/// Extracts the IconPack to the specified output directory.
		/// </summary>
		/// <param name="iconPackZipFile"></param>
		/// <param name="outputDirectory"></param>
		public static void ExtractIconPack( string iconPackZipFile, string outputDirectory )
		{
			using( var compressedFile = new ZipFile( iconPackZipFile ) )
			{
				compressedFile.ExtractProgress += OnExtractProgressChanged;
				// InvokeExtractProgressEvent hands the overwrite choice to
				// OnExtractProgressChanged for each file that already exists.
				compressedFile.ExtractAll( outputDirectory, ExtractExistingFileAction.InvokeExtractProgressEvent );
			}
		}

		/// <summary>
		/// Returns true if the icon pack exists.
		/// </summary>
		public static bool IconPackExists( )
		{
			return File.Exists( Locations.IconPackZipFile );
		}

		/// <summary>
		/// Returns true if all icons exists in the directory provided.
		/// </summary>
		/// <param name="directory">Directory to search.</param>
		/// <returns></returns>
		public static bool IconPackExists( string directory )
		{
			// All three folders must exist; a missing one means the pack counts as not extracted.
			return Directory.Exists( Path.Combine( directory, "MapIcons" ) ) &&
			       Directory.Exists( Path.Combine( directory, "PartBrowserIcons" ) ) &&
			       Directory.Exists( Path.Combine( directory, "PartUsageIcons" ) );
		}

		/// <summary>
		/// Removes the IconPack from its extracted state.
		/// </summary>
		public static void RemoveIconPack( )
		{
			RemoveIconPack( Locations.IconPack );
		}

		/// <summary>
		/// Removes the IconPack from the specified directory.
		/// </summary>
		/// <param name="directory"></param>
		public static void RemoveIconPack( string directory )
		{
			string mapIconPath = Path.Combine( directory, "MapIcons" );
			string partBrowserIconPath = Path.Combine( directory, "PartBrowserIcons" );
			string usageIconPath = Path.Combine( directory, "PartUsageIcons" );

			// Each folder is checked before deleting so a partly extracted or already removed pack
			// does not throw.
			if( Directory.Exists( mapIconPath ) )
			{
				Directory.Delete( mapIconPath, true );
			}
			if( Directory.Exists( partBrowserIconPath ) )
			{
				Directory.Delete( partBrowserIconPath, true );
			}
			if( Directory.Exists( usageIconPath ) )
			{
				Directory.Delete( usageIconPath, true );
			}
		}

		#region Private Methods

		private static void OnExtractProgressChanged( object sender, ExtractProgressEventArgs e )
		{
			// Overwrites an existing file only when the archived entry is newer (to the minute)
			if( e.EventType == ZipProgressEventType.Extracting_ExtractEntryWouldOverwrite )
			{
				// Builds the target path of the entry so its timestamp can be read from disk.
				var path = Path.Combine( e.ExtractLocation, e.CurrentEntry.FileName );

				if( File.Exists( path ) )
				{
					var fileLastWriteTime = File.GetLastWriteTime( path );
					// Seconds are dropped from both times so a difference of seconds alone does
					// not trigger an overwrite; 10:15:59 and 10:15:02 compare equal.
					var fileDate = new DateTime( fileLastWriteTime.Year, fileLastWriteTime.Month, fileLastWriteTime.Day, fileLastWriteTime.Hour, fileLastWriteTime.Minute, 0 );
					var extractedFileDate = new DateTime( e.CurrentEntry.LastModified.Year, e.CurrentEntry.LastModified.Month, e.CurrentEntry.LastModified.Day, e.CurrentEntry.LastModified.Hour, e.CurrentEntry.LastModified.Minute, 0 );

					// Only a strictly newer entry replaces the file; an equal or older entry keeps
					// the file on disk.
					if( extractedFileDate > fileDate )
					{
						e.CurrentEntry.ExtractExistingFile = ExtractExistingFileAction.OverwriteSilently;
						return;
					}
				}
				// Reached when the entry is not newer or the file is gone by the time of the
				// check, so nothing is overwritten.
				e.CurrentEntry.ExtractExistingFile = ExtractExistingFileAction.DoNotOverwrite;
			}
		}

		#endregion Private Methods
	}
}
