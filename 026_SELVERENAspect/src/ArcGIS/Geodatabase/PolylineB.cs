using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.ComponentModel;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
	/// <remarks />
	[GeneratedCodeAttribute( "xsd", "4.0.30319.1" )]
	[SerializableAttribute( )]
	[DebuggerStepThroughAttribute( )]
	[DesignerCategoryAttribute( "code" )]
	[XmlTypeAttribute( Namespace = "http://www.esri.com/schemas/ArcGIS/10.1" )]
	public class PolylineB : Polyline
	{
		private Byte[] bytesField;
		/// <remarks />
		[XmlElementAttribute( Form = XmlSchemaForm.Unqualified, DataType = "base64Binary", Order = 0 )]
		public Byte[] Bytes
		{
			get
			{
				return this.bytesField;
			}
			set
			{
				this.bytesField = value;
			}
		}
	}
}
