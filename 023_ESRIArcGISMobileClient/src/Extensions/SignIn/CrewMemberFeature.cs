/*
 * Declares a Feature subtype with protected write-only user ID, phone, email and time stamp. It
 * has public getters for small and large status icons and for distance text, and it overrides
 * SetProperties once for a FeatureDataRow and once for a FeatureDataReader.
 */
using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.Data;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Client.Extensions.SignIn
{
	public class CrewMemberFeature : Feature
	{
		protected string UserID
		{
			set
			{ 
			}
		}

		protected string Phone
		{
			set
			{
			}
		}

		protected string Email
		{
			set
			{
			}
		}

		protected DateTime TimeStamp
		{
			set
			{
			}
		}

		/// <summary>
		/// Both icon getters and DistanceFromGpsText return null, so display code must handle a
		/// missing image or text.
		/// </summary>
		public Bitmap SmallStatusIcon
		{
			get 
			{ 
				return null;
			}
		}

		public Bitmap LargeStatusIcon
		{
			get
			{
				return null;
			}
		}

		public string DistanceFromGpsText
		{
			get
			{
				return null;
			}
		}

		/// <summary>
		/// The two overloads differ only in their source, a single row or a reader.
		/// </summary>
		protected override void SetProperties(ESRI.ArcGIS.Mobile.MobileServices.FeatureDataRow row)
		{
		}

		protected override void SetProperties(ESRI.ArcGIS.Mobile.MobileServices.FeatureDataReader reader)
		{
		}
	}
}
