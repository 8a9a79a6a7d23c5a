/*
 * Declares a dialog built for one Feature that arranges its data columns as Group<DataColumn>
 * objects, along with two event-data classes. CreatingEditGroups and SavedEditedFeature are static
 * events with custom add and remove accessors, so a subscription covers every dialog instance
 * rather than one. Subclasses can override the virtual hooks for creating column groups, filling
 * group attributes and handling group activation. RefreshHeader and RefreshAttributes are
 * protected helpers that each take one group.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Data;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Client.Controls.Groups;

namespace ESRI.ArcGIS.Mobile.Client.Dialogs
{
    public class EditAttributesDialog : Dialog
    {
		public EditAttributesDialog (Feature feature)
		{
		}

        /// <summary>
        /// Event that is raised prior to creating every column's group during a feature's
        /// <see cref="Feature.Edit"/>
        /// </summary>
		public static event EventHandler<CreatingEditGroupsEventArgs> CreatingEditGroups
		{
			add
			{
			}
			remove
			{
			}
        }

		public static event EventHandler SavedEditedFeature
		{
			add
			{
			}
			remove
			{
			}
		}

		protected override void OnLoad(EventArgs e)
		{
		}

		/// <summary>
		/// Virtual, so a subclass can replace how the column groups are built for the feature.
		/// </summary>
		protected virtual void CreateColumnGroups()
		{
		}

		protected virtual void CreateGroupAttributes(Group<DataColumn> g)
		{
		}

        /// <summary>
        /// Receives both the DataColumn of the activated group and a string key.
        /// </summary>
        protected virtual void OnGroupActivated(DataColumn column, string key)
        {
        }

        protected void RefreshHeader(Group<DataColumn> g)
        {
        }

		protected void RefreshAttributes(Group<DataColumn> g)
		{
		}

		protected override void LeftSoftKeyClick(object sender, EventArgs e)
		{
		}

		protected override void RightSoftKeyClick(object sender, EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			// Passes disposal on to the Dialog base class with the same disposing flag.
			base.Dispose(disposing);
		}
	}

	/// <summary>
	/// Contains event data for the <see cref="EditAttributesDialog.CreatingEditGroups"/> event.
	/// </summary>
	public class CreatingEditGroupsEventArgs : EventArgs
	{
		/// <summary>
		/// Getter only, so handlers can change the list's contents but cannot replace the list;
		/// here it returns null.
		/// </summary>
		public IList<Group> Groups
		{
			get
			{
				return null;
			}
		}
        
		/// <summary>
		/// Fully qualified FeatureDataRow from the mobile services namespace; the getter here
		/// returns null.
		/// </summary>
		public ESRI.ArcGIS.Mobile.MobileServices.FeatureDataRow FeatureDataRow
		{
			get
			{
				return null;
			}
		}
	}

	/// <summary>
	/// Contains event data for the <see cref="EditAttributesDialog.SavedEditedFeature"/> event.
	/// </summary>
	public class SavedEditedFeatureEventArgs : EventArgs
	{
		public ESRI.ArcGIS.Mobile.MobileServices.FeatureDataRow FeatureDataRow
		{
			get
			{
				return null;
			}
		}
	}

}	
