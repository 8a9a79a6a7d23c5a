namespace SELVEREN.Aspect.Mobile.Loader
{
	using System.IO;
	using Common.Storage;

    /// <summary>
    /// Starts the application, or performs a maintenance task given on the command line.
    /// </summary>
	public static class Program
	{
		#region private const fields

		private const string MigrateSwitch = "migrate" ;
		private static readonly string OldSettingsPath = Path.Combine( Locations.ApplicationData, @"Velviza Systems\IntuiTrace Irrigation Mapping Software" );

        //this is full path because we know the details of where Aspect 1.x data directories
        //could be depending on which 1.x install was used. So if we couldn't find the data in the two places it might be,
        //we should give up and not mess with it. That is why we don't just get the base directory path from the system.
        private const string OldDataPath = @"\My Documents\IntuiTrace Irrigation Mapping Software";

		#endregion

		#region private methods

		[System.MTAThread]
		private static void Main( string[] args )
		{
			if ( args.Length > 0 )
			{
				// Not exclusive with the migrate switch: after removing the icon pack Main returns
				// without starting the application.
				if ( args[0].Equals( "ipremove" ) )
					Symbology.IconPackExtractor.RemoveIconPack();

				// Data is moved before settings; each step leaves existing destination entries in
				// place, so running it twice moves nothing new.
				if ( MigrateSwitch.Equals( args[0] ) )
				{
                    MigrateData();
					MigrateSettings();
					return;
				}
            }
			else
			{
				Runner.Run();
            }
		} // Main()

		private static void MigrateData()
		{
            var di = new DirectoryEx();
			var fi = new FileEx();
			var migrated = false;
			// is there old project data
			if ( di.Exists( OldDataPath ) )
			{
				// is there an aspect directory
				if ( di.Exists( Locations.ActiveProjectDirectory ) )
				{
					// migrate directories that don't exist
					var dirs = di.GetDirectories( OldDataPath );
					foreach ( var oldDir in dirs )
					{
						// Only top-level folders move, and only when no folder of the same name
						// exists in the project directory; a clash leaves the old folder where it
						// was.
						var dir = Path.GetFileName( oldDir );
						var nextDir = Path.Combine( Locations.ActiveProjectDirectory, dir );
						if ( !di.Exists( nextDir ) )
						{
							di.Move( oldDir, nextDir );
							migrated = true;
						}
					}
				}
				// no aspect folder, move old to the new one
				else
				{
					// The whole old folder becomes the project directory, so its contents arrive
					// under the new name with no merge.
					di.Move( OldDataPath, Locations.ActiveProjectDirectory );
					migrated = true;
				}
            }

			// delete all the version and info files
			if ( migrated )
			{
				// delete all the .info files
                var infoFiles = di.GetFiles( Locations.ActiveProjectDirectory, "*.info", true );
				// The search is recursive, so stale files are removed from every project
				// directory, including ones that were already there before migrating.
				foreach ( var info in infoFiles )
					fi.Delete( info );

				// delete all the .version files
				var versionFiles = di.GetFiles( Locations.ActiveProjectDirectory, "*.version", true );
				foreach ( var version in versionFiles )
					fi.Delete( version );

            }
        }

		private static void MigrateSettings()
		{
			var di = new DirectoryEx();
			var fi = new FileEx();
			var migrated = false;
			if ( di.Exists( OldSettingsPath ) )
			{
				if ( di.Exists( Locations.Settings ) )
				{
					// migrate over files
					var files = di.GetFiles( OldSettingsPath );
					foreach ( var oldFile in files )
					{
						var file = Path.GetFileName( oldFile );
						// special case, aspect act should always be aspect.act
						if ( string.CompareOrdinal( ".act", Path.GetExtension( oldFile ) ) == 0 )
							file = "aspect.act";
						var nextFile = Path.Combine( Locations.Settings, file );
						// An existing settings file wins; the old copy is left behind rather than
						// overwritten.
						if ( !fi.Exists( nextFile ) )
							fi.Move( oldFile, nextFile );
					}

					// migrate over catalog paths
					var oldCatPath = Path.Combine( OldSettingsPath, "Catalog" );
					if ( !di.Exists( Locations.ActiveCatalogsDirectory ) )
						di.CreateDirectory( Locations.ActiveCatalogsDirectory );
					// Assumes the old Catalog folder exists whenever the old settings folder does.
					var dirs = di.GetDirectories( oldCatPath );
					foreach ( var oldDir in dirs )
					{
						var dir = Path.GetFileName( oldDir );
						var nextDir = Path.Combine( Locations.ActiveCatalogsDirectory, dir );
						if ( !di.Exists( nextDir ) )
						{
							di.Move( oldDir, nextDir );
							// Moving plain settings files never sets the flag; only a moved
							// catalog folder triggers the cleanup below.
							migrated = true;
						}
					}
				}
				else
				{
					// The folder moves into the company folder, which a fresh install may lack.
					di.CreateDirectory( Path.GetDirectoryName( Locations.Settings ) );
					di.Move( OldSettingsPath, Locations.Settings );
					migrated = true ;

					// need to change the act name
					var acts = di.GetFiles( Locations.Settings, "*.act" );
					// With zero or several .act files none is renamed, since it is unclear which
					// one to pick.
					if ( acts.Length == 1 )
					{
						// Replace is case-sensitive and applies to the whole path, so a file
						// without "immobile" keeps its name.
						var aspectAct = acts[0].Replace( "immobile", "aspect" );
						fi.Move( acts[0], aspectAct ) ;
					}

				}
			}

			if ( migrated )
			{
				// delete all the .info files
                var infoFiles = di.GetFiles( Locations.ActiveCatalogsDirectory, "*.info", true );
                foreach ( var info in infoFiles )
				    fi.Delete( info );

				// delete all the .version files
                var versionFiles = di.GetFiles( Locations.ActiveCatalogsDirectory, "*.version", true );
                foreach ( var version in versionFiles )
				    fi.Delete( version );
				
			}
		}

		#endregion
	} // class Program
} // namespace SELVEREN.Aspect.Mobile.Loader
