/*
 * Designer for a component with Map and GpsConnection properties. When the component is newly
 * added, or when the default action runs, each still-empty property is pointed at the first Map or
 * GpsConnection already in the container. No new component is created.
 */
using System.Windows.Forms.Design;
using System.ComponentModel.Design;
using System.ComponentModel;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class GpsDisplayDesigner : ComponentDesigner
    {

        #region constructor

        public GpsDisplayDesigner()
        {
        }

        #endregion

        #region override stuff
        public override void Initialize(IComponent component)
        {
            base.Initialize(component);

            // While the host is loading, property values are being deserialized, so linking is
            // skipped and saved values are left as they were.
            IDesignerHost designerHost = (IDesignerHost)this.Component.Site.Container;
            if (designerHost.Loading)
            {
                return;
            }

            AssociateComponents();
        }

        public override void DoDefaultAction()
        {
            // The default action (such as a double-click) runs the linking again, which fills any
            // link that is still empty.
            AssociateComponents();
        }
        #endregion

        #region privates

        private void AssociateComponents()
        {
            // Passing false means no Map or GpsConnection is created when none exists, and the
            // property stays null.
            DesignerHelper.AssociateComponent(this, "ESRI.ArcGIS.Mobile.Map, ESRI.ArcGIS.Mobile", "Map", false);
            DesignerHelper.AssociateComponent(this, "ESRI.ArcGIS.Mobile.Gps.GpsConnection, ESRI.ArcGIS.Mobile", "GpsConnection", false);
        }

        #endregion

        #region IDesigner Members

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        #endregion
    }
}
