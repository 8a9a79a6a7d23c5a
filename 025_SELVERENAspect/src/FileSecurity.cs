using System;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

namespace SELVEREN.Aspect
{
	/// <summary>
	/// This class is used to change the permissions for files and directories.
	/// file.
	/// </summary>
	public sealed class FileSecurity
	{
		/// <summary>
		/// Checks to see if the user has the right for the give file or directory.
		/// </summary>
		/// <param name="path">The path to the file or directory.</param>
		/// <returns>True if the user has the right, otherwise false.</returns>
		public bool DoesUserHaveWriteAccess(string path)
		{
			if (string.IsNullOrEmpty(path))
			{
				throw new ArgumentNullException("path", "The path cannot be null or empty.");
			}

			bool access = false;

			if (File.Exists(path))
			{
				try
				{
					// Reading the access control list first makes a caller without
					// read-permissions rights fail here with UnauthorizedAccessException, before
					// the file is opened.
					ReadAccessControl(() => File.GetAccessControl(path));
					// Opening for read and write and closing at once proves write access without
					// changing the file's contents.
					using (File.Open(path, FileMode.Open, FileAccess.ReadWrite)) { }
					access = true;
				}
				catch (UnauthorizedAccessException) { /* No access */ }
			}
			else if (Directory.Exists(path))
			{
				try
				{
					// Reading the access control list of the directory fails early with
					// UnauthorizedAccessException when the caller cannot read its permissions.
					ReadAccessControl(() => Directory.GetAccessControl(path));

					// Write a temp directory to test the write rights
					string filePath = Path.Combine(path, Path.GetRandomFileName());
					// A random name makes it unlikely to collide with an existing entry; the
					// directory is removed again straight away so nothing is left behind.
					Directory.CreateDirectory(filePath);
					Directory.Delete(filePath);
					access = true;
				}
				catch (UnauthorizedAccessException) { /* No access */ }
			}
			else
			{
				// A path that is neither an existing file nor an existing directory is a caller
				// error, not a "no access" result, so it throws instead of returning false.
				throw new ArgumentException("The path does not point to an existing file or directory.");
			}

			return access;
		}

		/// <summary>
		/// Reads an access control list; where the platform keeps none (Mono on Unix), the write
		/// probe alone decides.
		/// </summary>
		private static void ReadAccessControl(Func<object> read)
		{
			try
			{
				read();
			}
			catch (PlatformNotSupportedException)
			{
			}
		}

		/// <summary>
		/// Given a directory path, this function will add 
		/// create/read/write/herit/propagate permissions for
		/// all files created in that directory for the built in
		/// users.
		/// </summary>
		/// <param name="directory">The directory where the files are stored.</param>
		/// <returns>True is permissions were added, otherwise false.</returns>
		public bool SetPermissions(string directory)
		{
			if (string.IsNullOrEmpty(directory))
			{
				throw new ArgumentNullException("directory", "The directory path cannot be null or empty.");
			}

			if (!Directory.Exists(directory))
			{
				throw new DirectoryNotFoundException("The directory does not exist.");
			}

			try
			{
				DirectoryInfo directoryInfo = new DirectoryInfo(directory);

				// Get the security control of the path
				DirectorySecurity directorySecurity = directoryInfo.GetAccessControl();

				// Standard user SID (what we set the permissions to)
				SecurityIdentifier sid = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);

				// Create a rule that only effects child folders and files
				FileSystemAccessRule rule = new FileSystemAccessRule(sid,
					FileSystemRights.ReadData |				// Open file
					FileSystemRights.WriteData |			// Save changes to file
					FileSystemRights.AppendData |			// Alter the file
					FileSystemRights.ReadExtendedAttributes |
					FileSystemRights.WriteExtendedAttributes |
					FileSystemRights.ReadAttributes |
					FileSystemRights.WriteAttributes |
					FileSystemRights.ReadPermissions,		// View the permissions of the file
					InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, // Only inherit from this directory
					PropagationFlags.InheritOnly, // Only inherit to child folders/files
					AccessControlType.Allow);

				directorySecurity.AddAccessRule(rule);

				// The rule only takes effect once the modified security object is written back;
				// AddAccessRule alone changes the in-memory copy.
				directoryInfo.SetAccessControl(directorySecurity);
			}
			catch (UnauthorizedAccessException exception)
			{
				// Every expected failure is wrapped in FileSecurityException, so callers handle
				// one exception type and keep the original as the inner exception.
				throw new FileSecurityException(exception.Message, exception);
			}
			catch (IOException exception)
			{
				throw new FileSecurityException(exception.Message, exception);
			}
			catch (IdentityNotMappedException exception)
			{
				throw new FileSecurityException(exception.Message, exception);
			}
			catch(PlatformNotSupportedException)
			{
				// A platform that keeps no access control lists (Mono on Unix) has none to set: as in
				// the access probe, the write probe decides.
				return false;
			}
			catch(System.Security.SecurityException exception)
			{
				throw new FileSecurityException(exception.Message, exception);
			}

			return true;
		}
	}
}
