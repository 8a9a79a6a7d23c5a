/*
 * Base for custom converters: Serialize turns an object into a name-value dictionary, Deserialize
 * rebuilds it from one, and SupportedTypes names the types handled.
 */
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.JsonSerializer
{
	public abstract class JavaScriptConverter
	{
        public JavaScriptConverter(){}

		public abstract object Deserialize(IDictionary<string, object> dictionary, Type type, JavaScriptSerializer serializer);
		public abstract IDictionary<string, object> Serialize(object obj, JavaScriptSerializer serializer);

		public abstract IEnumerable<Type> SupportedTypes { get; }
	}
}
