using System;
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Storage;
using SELVEREN.Common.Data;
using System.IO;

namespace SELVEREN.Aspect.Projects
{
	/// <summary>
	/// Used to create or retrieve an Aspect project and get information about available projects.
	/// </summary>
	public static class ProjectFactory
	{
		/// <summary>
		/// Creates a new aspect project.
		/// </summary>
		/// <param name="projectInfo">Information about the project.</param>
		/// <param name="storageEngine">The engine to use when storing project information.</param>
		public static void CreateProject( ProjectInfo projectInfo, StorageEngine storageEngine )
		{
			// ensure project name does not have trailing or leading spaces
			projectInfo.Name = projectInfo.Name.Trim();

			// Only SqlCe is supported; any other engine throws before anything is written to disk.
			switch( storageEngine )
			{
				case StorageEngine.SqlCe:
					SqlCeProjectCreator creator = new SqlCeProjectCreator();
					if( !Directory.Exists( Locations.ActiveProjectDirectory ) )
						Directory.CreateDirectory( Locations.ActiveProjectDirectory );
					// The creator returns an open container, which is disposed at once because
					// creation only needs the files to exist.
					IDataContainer<ProjectStorage> store = creator.CreateProject( Locations.ActiveProjectDirectory, projectInfo );
					store.Dispose();
					break;
				default:
					throw new InvalidOperationException( "The specified storage engine is not supported." );
			}
		}

		/// <summary>
		/// Gets all aspect projects that are stored at the default project location.
		/// </summary>
		public static Dictionary<ProjectInfo, ProjectVersionInfo> FindLocalProjects()
		{
			SqlCeProjectEnumerator available = new SqlCeProjectEnumerator(
				Locations.ActiveProjectDirectory, new FileEx(), new DirectoryEx() );
			return available.EnumerateItems();
		}

		/// <summary>
		/// Opens an aspect project from the active project directory.
		/// </summary>
		/// <param name="projectInfo">Identifying information for the project.</param>
		/// <param name="storageEngine">The method used to store project information.</param>
		/// <returns>An Aspect project data container.</returns>
		public static IDataContainer<ProjectStorage> GetProject( ProjectInfo projectInfo, StorageEngine storageEngine )
		{
			switch ( storageEngine )
			{
				case StorageEngine.SqlCe:
					// Projects live in a folder named by the project id, and the database file
					// inside it is named after the project.
					string projectDir = Path.Combine( Locations.ActiveProjectDirectory, projectInfo.Id.ToString() );
					string projectFile = string.Format( "{0}.{1}", projectInfo.Name, FileExtensions.Project );
					// check if the project is located in a network directory and make sure
					// the project file is located on this computer (or at least not across
					// a network since shared ce projects are broken at the moment)
					string dbPath = Path.Combine( projectDir, projectFile );
					FileInfo ceDbInfo = new FileInfo( dbPath );
					bool network = false;
					// For network projects the database is opened from this per-user local folder,
					// while projectDir remains the shared location.
					string localProjectDir = Path.Combine( Environment.GetFolderPath( Environment.SpecialFolder.LocalApplicationData ), "Aspect\\Projects", projectInfo.Id.ToString() );
					Uri rootUri;
					// If the root cannot be parsed as an absolute URI, the project is treated as
					// local.
					if ( ceDbInfo.Directory != null && Uri.TryCreate( ceDbInfo.Directory.Root.FullName, UriKind.Absolute, out rootUri ) )
					{
						// if the directory is UNC, simply assume it is a network drive
						if ( rootUri.IsUnc )
							network = true;
						else
						{
							// it may actually be a network drive, so we need to check that
							// NOTE: this probably could be inaccurate in certain circumstances
							DriveInfo dirDrive = new DriveInfo( ceDbInfo.Directory.Root.FullName );
							if ( dirDrive.DriveType == DriveType.Network )
								network = true;
						}
					}

					string directoryName = Path.GetDirectoryName( dbPath );

					if ( string.IsNullOrEmpty( directoryName ) )
						throw new ArgumentException( "The project directory is invalid." );

					// determine whether the project is being opened by somebody else
					string lockFilePath = Path.Combine( directoryName, "open.lock" );
					// The lock must be taken before any copying or opening, so two users never
					// work on the same project files at once.
					LockResult result = LockFile.GetLock( lockFilePath, FileEx.Default );

					// An abandoned lock that could not be reclaimed is reported separately from an
					// ordinary lock held by another user.
					if(result.Abandoned && !result.Reclaimed)
						throw new ItemLockedException( result.User ) { Abandoned = true };
					else if(result.Failed)
						throw new ItemLockedException( result.User );

					// lock the project
					LockFile thisLock = result.LockFile;

					// Only a reclaimed lock triggers the copy below; a fresh lock leaves the local
					// folder alone.
					if(network)
					{
						// user hijacked lock
						if(result.Reclaimed && DirectoryEx.Default.Exists( localProjectDir ))
						{
							// delete the lock in the local project folder if it exists
							string localLock = PathEx.Default.Combine( localProjectDir, "open.lock" );
							// The stale local lock is deleted first so that CopyDirectory does not
							// carry it back into the shared folder.
							if(FileEx.Default.Exists( localLock ))
								FileEx.Default.Delete( localLock );

							// copy everything else to the project folder
							DirectoryEx.Default.CopyDirectory( localProjectDir, projectDir, true );

							// delete orphaned copy of project
							DirectoryEx.Default.Delete( localProjectDir, true );
						}

						// try to open project
						try
						{
							// If opening fails, the lock is released before rethrowing, so a
							// failed open does not leave the project locked.
							return new SqlCeNetworkedProject( Path.Combine( localProjectDir, projectFile ), projectDir, thisLock );
						}
						catch(Exception)
						{
                            // remove lock file
						    thisLock.Delete();

							// throw exception up the chain
							throw;
						}
					}
					else
					{
						// the project isn't located on a network drive, so just open it normally
						return new SqlCeProject( dbPath, thisLock );
					}
				// Any engine other than SqlCe is rejected here, matching CreateProject.
				default:
					throw new InvalidOperationException( "The specified storage engine is not supported." );
			}
		}
	}
}
