/*
 * Maps types to the string ids written under "__type" and back again.
 */
using System;

namespace ESRI.ArcGIS.Mobile.JsonSerializer
{
	public abstract class JavaScriptTypeResolver
	{
        public JavaScriptTypeResolver(){}

		public abstract string ResolveTypeId(Type type);
		public abstract Type ResolveType(string id);
	}
}
