/*
 * Designer for MapGraphicLayer components that adds the Events property tab. It also marks the
 * component as not a toolbox item unless a ToolboxItem attribute is already present.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms.Design;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class MapGraphicLayerDesigner : ComponentDesigner
    {
        public MapGraphicLayerDesigner()
        { }

        protected override void PreFilterAttributes(IDictionary attributes)
        {
            base.PreFilterAttributes(attributes);
            // Component scope limits the Events tab to when a MapGraphicLayer is selected.
            PropertyTabAttribute propertyTabAttribute = new PropertyTabAttribute(typeof(EventsTab), PropertyTabScope.Component);
            attributes.Add(propertyTabAttribute.GetType(), propertyTabAttribute);

            ToolboxItemAttribute toolBoxItemAttribute = new ToolboxItemAttribute(false);

            // Added only when absent, so any ToolboxItem attribute the type already declares wins.
            if (!attributes.Contains(toolBoxItemAttribute.GetType()))
            {
                attributes.Add(toolBoxItemAttribute.GetType(), toolBoxItemAttribute);
            }
        }
    }
}
