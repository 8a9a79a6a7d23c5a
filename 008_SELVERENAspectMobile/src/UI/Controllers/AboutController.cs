/*
 * Fills the About view with license and version text. The constructor reads the stored license
 * provision once. Each time a non-null view is assigned, the controller links itself to that view
 * and pushes three strings built from that provision and the executing assembly. Any missing
 * license detail is shown as "Unknown".
 */
using System;
using System.Linq;
using System.Reflection;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Common.Licensing;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using MVCSharpCF.Core;
using Ninject;

namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
	public class AboutController : ControllerBase<IAboutView>
	{
		private readonly LicenseProvision<AspectLicense> _provision;

		public AboutController(LicenseProvider<AspectLicense> licenseProvider)
		{
			if (licenseProvider == null)
			{
				throw new ArgumentNullException("licenseProvider");
			}

			_provision = licenseProvider.GetStoredLicenseProvision(false);
		}

		#region Protected methods.

		public override IAboutView View
		{
			get
			{
				return base.View;
			}

			set
			{
				base.View = value;

				// Setting the property to null only clears the view; no text is pushed.
				if ( base.View != null )
				{
					base.View.Controller = this;
					View.SetExpiration(this.GetExpirationDate());
					View.SetSerialNumber(this.GetSerialNumber());
					View.SetVersion(this.GetVersionString());
				}
			}
		}

		public void OpenFieldGuide()
		{
			Runner.OpenFieldGuide();
		}

		#endregion Protected methods.

		#region Private methods.

		private string GetExpirationDate()
		{
			if (_provision.License == null)
			{
				return "Unknown";
			}
			
			// The date uses the current culture's short date format.
			return _provision.License.Expiration == null ? "Unknown" : _provision.License.Expiration.Value.ToShortDateString();
		}

		private string GetSerialNumber()
		{
			if ( _provision.License == null )
			{
				return "Unknown";
			}

			if ( string.IsNullOrEmpty( _provision.License.SerialNumber ) == true )
			{
				return "Unknown";
			}

			// For example, serial "A1" at Professional level gives "A1 (Professional)"; any other
			// level returns the serial unchanged.
			switch ( _provision.License.ProductLevel )
			{
				case ( AspectProductLevel.Standard ):
					return string.Format( "{0} (Standard)", _provision.License.SerialNumber );

				case ( AspectProductLevel.Professional ):
					return string.Format( "{0} (Professional)", _provision.License.SerialNumber );

				case ( AspectProductLevel.Demo ):
					return string.Format( "{0} (Demo)", _provision.License.SerialNumber );

				default:
					return _provision.License.SerialNumber;
			}
		}

		private string GetVersionString()
		{
			var attributes = Assembly.GetExecutingAssembly().GetCustomAttributes( typeof ( AssemblyInformationalVersionAttribute ), false );
			AssemblyInformationalVersionAttribute titleAttribute = attributes.FirstOrDefault() as AssemblyInformationalVersionAttribute;
			return titleAttribute != null
				? titleAttribute.InformationalVersion
				: Assembly.GetExecutingAssembly().GetName().Version.ToString();
		}

		#endregion Private methods.
	}
}
