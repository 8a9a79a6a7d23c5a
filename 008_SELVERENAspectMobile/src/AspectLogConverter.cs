using System.IO;
using log4net.Util;
using SELVEREN.Aspect.Properties;

namespace SELVEREN.Aspect.Mobile
{
	/// <summary>
	/// Resolves the full path of the log file
	/// </summary>
	public class AspectLogConverter : PatternConverter
	{
		/// <summary>
		/// Spaces are stripped from the product name, so "My Product" gives "MyProduct_log.txt" in
		/// the error-log folder.
		/// </summary>
		protected override void Convert( TextWriter writer, object state )
		{
			writer.Write( Path.Combine( Locations.MobileErrorLog, string.Format( "{0}_log.txt", Resources.ProductName.Replace( " ", string.Empty ) ) ) );
		}
	}
}
