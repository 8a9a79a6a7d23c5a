/*
 * Builds, once when the class is first used, the file system paths Aspect relies on: settings,
 * catalogs, logs, activation and demo files under the roaming application data folder, project and
 * picture folders under the user's documents, and help, icon pack and deployment paths beside the
 * running assembly. The shared documents path is read from the machine's registry shell folder
 * entries. Two properties return the project and catalog directories currently in use.
 */
using System;
using System.IO;
using System.Reflection;
using SELVEREN.Aspect.Properties;
using SELVEREN.Common.Storage;
using Microsoft.Win32;

namespace SELVEREN.Aspect
{
	/// <summary>
	/// File system locations and constants used by Aspect.
	/// </summary>
	public static class Locations
	{
		/// <summary>
		/// Relative company\product segment joined under ApplicationData to form Settings.
		/// </summary>
		private static readonly String FullProductPath = Path.Combine( Resources.CompanyName, Resources.ProductName );

		/// <summary>
		/// The executing assembly directory
		/// </summary>
		public static readonly String RunningDirectory = Path.GetDirectoryName( new Uri( Assembly.GetExecutingAssembly( ).GetName( ).CodeBase ).LocalPath );

		public static readonly String ApplicationData = Environment.GetFolderPath( Environment.SpecialFolder.ApplicationData ); //AppData\Roaming

		public static readonly String UserDocuments = Environment.GetFolderPath( Environment.SpecialFolder.MyDocuments ); //Documents

		/// <summary>
		/// Resolved through the registry. It can also hold the not-found message text or an empty
		/// string instead of a folder path.
		/// </summary>
		public static readonly String SharedDocuments = GetShellFolderPath( "Common Documents" );

		/// <summary>
		/// Static readonly fields initialize in textual order. Each path here must be declared
		/// below the fields it combines, or it would see null and Path.Combine would throw.
		/// </summary>
		public static readonly String MobileProjects = Path.Combine( UserDocuments, Resources.ProductName );

		/// <summary>
		/// Opened under HKEY_LOCAL_MACHINE by GetShellFolderPath.
		/// </summary>
		private const String ShellFoldersKey = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders";
		private const String CommonDocumentsKey = "Common Documents";
		private const String FolderKeyNotFoundMessage = "Folder key not found";
		private const String CatalogFolderName = "Catalog";
		private const String IconPackFolderName = "IconPack";
		private const String IconPackZipFileName = "IconPack.zip";
		private const String GpsSettingsFileName = "GpsSettings.xml";
		private const String CollectionSettingsFileName = "CollectionSettings.xml";
		private const String PreferenceSettingsFileName = "Preferences.xml";
		private const String DeployableAppsDirectoryName = "Deploy";
		private const String PrerequisitseDirectoryName = "Prerequisites";
		private const String LogsFolderName = "Logs";
		private const String DemoFolderName = "d-3366";
		public const String DemoFileName = "D.xml";
		public const String ImageSnapFileName = "AspectImage.jpg";

		/// <summary>
		/// For example, this resolves to &lt;AppData&gt;\&lt;CompanyName&gt;\&lt;ProductName&gt;.
		/// Most mobile and desktop settings paths below are built from it.
		/// </summary>
		public static readonly String Settings = Path.Combine( ApplicationData, FullProductPath );
		public const String ActivationFileName = "aspect.act";
		public static readonly String ActivationFile = Path.Combine( Settings, ActivationFileName );
		public static readonly String DemoPath = Path.Combine( ApplicationData, DemoFolderName );
		public static readonly String DemoSettingsFile = Path.Combine( DemoPath, DemoFileName );
		/// <summary>
		/// The same folder as Settings, so each Mobile path matches its non-mobile counterpart, for
		/// example MobileActivationFile and ActivationFile.
		/// </summary>
		public static readonly String MobileSettings = Settings;
		public static readonly String MobileErrorLog = Path.Combine( Settings, LogsFolderName );
		public static readonly String MobileCatalogs = Path.Combine( MobileSettings, CatalogFolderName );
		public static readonly String MobileFieldGuide = Path.Combine( RunningDirectory, @"Help\Aspect-Field-Guide.html" );
		public static readonly String MobileActivationFile = Path.Combine( MobileSettings, ActivationFileName );
		public static readonly String MobileGpsSettings = Path.Combine( MobileSettings, GpsSettingsFileName );
		public static readonly String MobileCollectionSettings = Path.Combine( MobileSettings, CollectionSettingsFileName );
		public static readonly String PreferencesPath = Path.Combine( Settings, PreferenceSettingsFileName );
		/// <summary>
		/// Not readonly, so it can be reassigned at run time. ActiveProjectDirectory reads it on
		/// every call and follows the change.
		/// </summary>
		public static String DesktopProjects = MobileProjects;
		public static readonly String DesktopCatalogs = MobileCatalogs;
		public static readonly String DesktopErrorLog = Path.Combine( Settings, LogsFolderName );
		public static readonly String DesktopManual = Path.Combine( Path.Combine( RunningDirectory, "Help" ), "Aspect-Manual.pdf" );
		public static readonly String IconPack = Path.Combine( RunningDirectory, IconPackFolderName );
		public static readonly String IconPackZipFile = Path.Combine( IconPack, IconPackZipFileName );
		public static readonly String BasemapFolderName = "Basemap";
		public static readonly String DeployableApps = Path.Combine( RunningDirectory, DeployableAppsDirectoryName );
		public static readonly String Prerequisites = Path.Combine( DeployableApps, PrerequisitseDirectoryName );
		public static readonly String JSRapiCab = Path.Combine( Path.Combine( DeployableApps, "JSRapi" ), "JSRapi.xml" );
		public static readonly String ImageSnapDirectory = PathEx.Default.Combine( UserDocuments, "My Pictures" );
		public static readonly String ImageSnapPath = PathEx.Default.Combine( ImageSnapDirectory, ImageSnapFileName );

		/// <summary>
		/// Gets the active project directory.
		/// </summary>
		/// <value>The active project directory.</value>
		public static string ActiveProjectDirectory { get { return DesktopProjects; } }

		/// <summary>
		/// Gets the active catalogs directory.
		/// </summary>
		/// <value>The active catalogs directory.</value>
		public static string ActiveCatalogsDirectory { get { return DesktopCatalogs; } }

		/// <summary>
		/// Gets the shell folder path.
		/// </summary>
		/// <param name="folderKey">The folder key.</param>
		/// <returns></returns>
		private static string GetShellFolderPath( string folderKey )
		{
			// OpenSubKey returns null when the key is missing. The using block disposes the key
			// after the value is read.
			using( RegistryKey key = Registry.LocalMachine.OpenSubKey( ShellFoldersKey ) )
			{
				if( key != null )
				{
					// Registry.GetValue needs the full key name, which key.Name supplies. It
					// returns the not-found message when the value name is absent.
					return Convert.ToString( Registry.GetValue( key.Name, folderKey, FolderKeyNotFoundMessage ) );
				}
			}

			// Reached only when the shell folders key could not be opened.
			return string.Empty;
		}
	}
}
