/*
 * Emits the log file path for log4net patterns: the product name without spaces plus "_log.txt",
 * inside the desktop error log folder.
 */
using System.IO;
using log4net.Core;
using log4net.Util;

namespace SELVEREN.Aspect.Desktop
{
	public class Log4NetFilePatternConverter: PatternConverter
	{
		protected override void Convert(TextWriter writer, object state)
		{
			writer.Write(Path.Combine(Locations.DesktopErrorLog, string.Format("{0}_log.txt", Desktop.Properties.Resources.ProductName.Replace(" ", string.Empty))));
		}
	}
}
