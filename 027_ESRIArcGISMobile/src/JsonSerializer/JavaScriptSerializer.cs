using System.Text;
using System.Collections;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.JsonSerializer
{
	/// <summary>
	/// JSON serializer; converters registered with RegisterConverters handle their SupportedTypes.
	/// </summary>
	public class JavaScriptSerializer
	{
        public JavaScriptSerializer() { }

        public JavaScriptSerializer(JavaScriptTypeResolver resolver) { }

        public int MaxJsonLength
        {
            set { ; }
        }

        public int RecursionLimit
        {
            set { ; }
        }

        public void RegisterConverters(IEnumerable<JavaScriptConverter> converters) { }
        public void Serialize(object obj, StringBuilder output) { }
	}
}
