using System.Xml;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile.Client
{
	/// <summary>
	/// Defines how a single field in an sdf file can be edited given a set of conditions.
	/// </summary>
	public class EditableField : Field
	{
		/// <summary>
		/// ReadXml and WriteXml do not touch the stream, so edit settings are not persisted.
		/// </summary>
		public override void ReadXml(XmlReader reader)
		{
		}

		public override void WriteXml(XmlWriter writer)
		{
		}
	}
}
