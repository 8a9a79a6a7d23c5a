using System.Xml;

namespace ESRI.ArcGIS.Mobile.Client.Extensions.FieldCrewLogging
{
	/// <summary>
	/// FieldCrewLoggingExtension is a <see cref="ProjectExtension"/> that allows a user to interact with
	/// the RemoteCrewMembership feature layer.  It uses the crew utility services to:
	/// 1.) Create crew members
	/// 2.) Send crew member e-mail invitations and phone invitations
	/// 3.) Revoke crew member invitations
	/// </summary>
	public class FieldCrewLoggingExtension : ProjectExtension
	{
		public FieldCrewLoggingExtension()
		{
		}

		/// <summary>
		/// Initialize, OnOwnerInitialized and Uninitialize run in project order but do nothing
		/// here.
		/// </summary>
		protected internal override void Initialize()
		{
		}

		protected internal override void OnOwnerInitialized()
		{
		}

		protected internal override void Uninitialize()
		{
		}

		/// <summary>
		/// ReadXml consumes nothing from the reader, so the caller's read position is unchanged.
		/// </summary>
		public override void ReadXml(XmlReader reader)
		{
		}

		public override void WriteXml(XmlWriter writer)
		{
		}
	}
}
