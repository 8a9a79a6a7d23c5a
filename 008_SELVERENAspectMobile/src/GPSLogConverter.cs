/*
 * Writes the GPS log file path, gps.txt inside the mobile error log folder, into a log4net
 * pattern.
 */
using System.IO;
using log4net.Util;

namespace SELVEREN.Aspect.Mobile
{
	public class GPSLogConverter : PatternConverter
	{
		#region Protected methods.

		protected override void Convert( TextWriter writer, object state )
		{
			writer.Write( Path.Combine( Locations.MobileErrorLog, "gps.txt" ) );
		}

		#endregion Protected methods.
	}
}
