/*
 * Declares a page built from a FeatureTypeFilter and, in one overload, a GeometryType. It exposes
 * FeatureTypes and a RightMenuItem and declares FeatureTypeActivated, whose data carries a
 * FeatureLayer and a FeatureType.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Client.Pages
{
    public class FeatureTypePage : Page
    {
        public FeatureTypePage(FeatureTypeFilter filter, GeometryType geometryType)
        {
        }

        public FeatureTypePage(FeatureTypeFilter filter)
        {
        }

        public IList<FeatureType> FeatureTypes
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// The field initializer runs before any constructor body, so RightMenuItem already has an
        /// object during construction and OnLoad.
        /// </summary>
        private MenuItem _rightMenuItem = new MenuItem();

        public MenuItem RightMenuItem
        {
            get
            {
                // Returns the same MenuItem on every get, so attached handlers and settings are kept.
                return _rightMenuItem;
            }
        }

        /// <summary>
        /// Generic EventHandler, so handlers receive FeatureTypeActivatedArgs directly without a
        /// cast.
        /// </summary>
        public event EventHandler<FeatureTypeActivatedArgs> FeatureTypeActivated;

        protected override void OnLoad(EventArgs e)
        {
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }
    }

    public class FeatureTypeActivatedArgs : EventArgs
    {
        /// <summary>
        /// Both getters in the argument class return null, so handlers should check them before
        /// use.
        /// </summary>
        public ESRI.ArcGIS.Mobile.MobileServices.FeatureLayer FeatureLayer
        {
            get
            {
                return null;
            }
        }
        public ESRI.ArcGIS.Mobile.MobileServices.FeatureType FeatureType
        {
            get
            {
                return null;
            }
        }
    }
}
