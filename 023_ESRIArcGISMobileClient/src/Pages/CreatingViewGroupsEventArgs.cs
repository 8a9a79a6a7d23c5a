using System;
using System.Collections.Generic;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Client.Controls.Groups;

namespace ESRI.ArcGIS.Mobile.Client.Pages
{
	/// <summary>
	/// 
	/// </summary>
    public class CreatingViewGroupsEventArgs : EventArgs
    {
        /// <summary>
        /// 
        /// </summary>
		public IList<Group> Groups
		{ get; }

        /// <summary>
        /// 
        /// </summary>
		public Feature Feature
		{ get; }
    }
}
