/*
 * Designer for the mobile cache component, with no behavior beyond the base component designer.
 */
using System.Windows.Forms.Design;
using System.ComponentModel.Design;
using System.ComponentModel;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class MobileCacheDesigner : ComponentDesigner
    {
        #region constructor

        public MobileCacheDesigner()
        {
        }
        #endregion
    }
}
