/*
 * Smart-tag panel showing Server and Service as editable text fields for a component designed by
 * MobileServiceDesigner.
 */
using System.ComponentModel.Design;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class MobileServiceActionList : DesignerActionList
    {
        MobileServiceDesigner m_owner;
        public MobileServiceActionList(MobileServiceDesigner designer)
            : base(designer.Component)
        {
            m_owner = designer;
        }

        public override DesignerActionItemCollection GetSortedActionItems()
        {
            DesignerActionItemCollection items = new DesignerActionItemCollection();

            // The first argument must match a property name on this class, since the panel binds
            // each item to it by name.
            items.Add(new DesignerActionPropertyItem("Server", "Server", "Service", "Server Name"));
            items.Add(new DesignerActionPropertyItem("Service", "Service", "Service", "Service Name"));

            return items;
        }

        [DesignOnly(true), DefaultValue(""), Category("Service"), Description("The service name of the Web Server.")]
        public string Service
        {
            // Reads straight from the designer, which keeps the parsed value.
            get { return m_owner.Service; }
            // Writes through the component's property descriptor, which
            // MobileServiceDesigner.PreFilterProperties redirects to the designer; going through
            // the descriptor raises the design-time change notifications, and the designer's
            // setter then rebuilds Url.
            set { TypeDescriptor.GetProperties(Component)["Service"].SetValue(Component, value); }
        }

        [DesignOnly(true), DefaultValue(""), Category("Service"), Description("The name of the Web Server.")]
        public string Server
        {
            get { return m_owner.Server; }
            set { TypeDescriptor.GetProperties(Component)["Server"].SetValue(Component, value); }
        }
    }
}
