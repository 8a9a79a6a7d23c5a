/*
 * Designer for a component with a Map property. When the component is newly added, or when the
 * default action runs, the property is set to the first Map already in the container if it is
 * still empty. No Map is ever created.
 */
using System.Windows.Forms.Design;
using System.ComponentModel.Design;
using System.ComponentModel;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class ScaleBarDesigner : ComponentDesigner
    {

        #region constructor

        public ScaleBarDesigner()
        {
        }

        #endregion

        #region override stuff
        public override void Initialize(IComponent component)
        {
            base.Initialize(component);

            // While the host is loading, the Map value saved with the form is being restored, so
            // linking is skipped.
            IDesignerHost designerHost = (IDesignerHost)this.Component.Site.Container;
            if (designerHost.Loading)
            {
                return;
            }

            AssociateComponents();
        }

        public override void DoDefaultAction()
        {
            AssociateComponents();
        }
        #endregion

        #region privates

        private void AssociateComponents()
        {
            // With create false, the Map property stays null when the container has no Map.
            DesignerHelper.AssociateComponent(this, "ESRI.ArcGIS.Mobile.Map, ESRI.ArcGIS.Mobile", "Map", false);
        }

        #endregion
    }
}
