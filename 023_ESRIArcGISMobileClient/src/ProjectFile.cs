using System.IO;

namespace ESRI.ArcGIS.Mobile.Client
{
	/// <summary>
	/// Represents a .mproj file.
	/// </summary>
	public class ProjectFile
	{
		/// <summary>
		/// Gets the name of the project without the extension.
		/// </summary>
		public string Name
		{ get; }

		/// <summary>
		/// Gets the file information.
		/// </summary>
		public FileInfo FileInfo
		{ get; }
    
		/// <summary>
		/// Gets the project's base directory.
		/// </summary>
		public string DirectoryName
		{ get; }
    
		/// <summary>
		/// Gets the name of the directory where the project is located.
		/// </summary>
		public string StorageLocation
		{ get; }
	}
}
