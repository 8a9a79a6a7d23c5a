/*
 * Control designer for the Map. When a Map is newly added, or on the default action, it links the
 * first MobileCache in the container into the Map's DataSources list and creates one if none
 * exists. It accepts drag-and-drop of DataSource components onto the Map, adding them to
 * DataSources. A smart-tag panel opens the editors for DataSources, MapActions and
 * MapGraphicLayers. The drag handlers decide from the designer's current selection, not from the
 * dragged data object.
 */
using System;
using System.Collections;
using System.Windows.Forms.Design;
using System.ComponentModel.Design;
using System.ComponentModel;
using System.Windows.Forms;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class MapDesigner : ControlDesigner
    {
        #region privates

        /// <summary>
        /// Built on first access to ActionLists and reused afterwards.
        /// </summary>
        private DesignerActionListCollection m_actionLists;

        #endregion

        #region constructor

        public MapDesigner()
        {
            // Drag-and-drop must be enabled for the OnDrag overrides below to receive events.
            EnableDragDrop(true);
        }

        #endregion

        #region override stuff

        public override void Initialize(IComponent component)
        {
            base.Initialize(component);

            // Skipped during load so that deserializing an existing form does not add another
            // entry to DataSources.
            IDesignerHost designerHost = (IDesignerHost)this.Component.Site.Container;
            if (designerHost.Loading)
            {
                return;
            }

            AssociateComponents();
        }

        public override DesignerActionListCollection ActionLists
        {
            get
            {
                // Created lazily on first request, and the same collection is returned every time.
                if (m_actionLists == null)
                {
                    m_actionLists = new DesignerActionListCollection();
                    m_actionLists.Add(new MapDesignerActionList(this));
                }
                return m_actionLists;
            }
        }

        public override void DoDefaultAction()
        {
            AssociateComponents();
        }
        #endregion

        #region privates

        private void AssociateComponents()
        {
            // create is true, so a MobileCache is added to the container when none exists and then
            // appended to DataSources.
            DesignerHelper.AssociateComponentToCollection(this, "ESRI.ArcGIS.Mobile.MobileServices.MobileCache, ESRI.ArcGIS.Mobile", "DataSources", true);
        }

        #endregion

        #region OLE Drag & Drop handling

        /// <summary>
        /// Adds every selected DataSource component that is not yet in the Map's DataSources list;
        /// other selected components and entries already listed are skipped, so dropping the same
        /// selection twice adds nothing new.
        /// </summary>
        protected override void OnDragDrop(DragEventArgs de)
        {
            ITypeResolutionService ts = (ITypeResolutionService)GetService(typeof(ITypeResolutionService));
            Type dataSourcetype = ts.GetType("ESRI.ArcGIS.Mobile.DataSource, ESRI.ArcGIS.Mobile");
            ISelectionService ss = (ISelectionService)GetService(typeof(ISelectionService));

            // The dropped items are taken from the selection service, so this assumes the
            // selection still holds the components being dragged.
            ICollection selectedComponents = ss.GetSelectedComponents();

            PropertyDescriptor propDesc = TypeDescriptor.GetProperties(Component)["DataSources"];
            if (propDesc == null)
                return;

            IList list = propDesc.GetValue(Component) as IList;
            if (list == null)
                return;

            foreach (object comp in selectedComponents)
            {
                if (!dataSourcetype.IsInstanceOfType(comp))
                {
                    continue;
                }

                if (list.Contains(comp))
                {
                    continue;
                }
                
                list.Add(comp);
            }

            // Activating the host returns focus to the designer window after the drop.
            IDesignerHost service = (IDesignerHost)GetService(typeof(IDesignerHost));
            if (service != null)
            {
                service.Activate();
            }
        }

        /// <summary>
        /// Shows the copy cursor if at least one selected component is a DataSource; for example, a
        /// selection of a button and one DataSource still shows Copy, and only the DataSource is
        /// added on drop.
        /// </summary>
        protected override void OnDragOver(DragEventArgs de)
        {
            ITypeResolutionService ts = (ITypeResolutionService)GetService(typeof(ITypeResolutionService));
            Type dataSourcetype = ts.GetType("ESRI.ArcGIS.Mobile.DataSource, ESRI.ArcGIS.Mobile");
            ISelectionService ss = (ISelectionService)GetService(typeof(ISelectionService));

            ICollection selectedComponents = ss.GetSelectedComponents();

            try
            {
                bool acceptDrop = false;

                // Stops at the first DataSource, so acceptDrop ends true if any selected component
                // matches and false if none does or the selection is empty.
                foreach (object comp in selectedComponents)
                {
                    acceptDrop = dataSourcetype.IsInstanceOfType(comp);
                    if (acceptDrop)
                    {
                        break;
                    }
                }

                if (acceptDrop == false)
                {
                    return;
                }

                de.Effect = DragDropEffects.Copy;
            }
            finally
            {
                // Runs in finally so the base handler is called whether or not the drop is
                // accepted, including on the early return.
                base.OnDragOver(de);
            }
        }

        /// <summary>
        /// Same check as OnDragOver, applied when the drag first enters the Map.
        /// </summary>
        protected override void OnDragEnter(DragEventArgs de)
        {
            ITypeResolutionService ts = (ITypeResolutionService)GetService(typeof(ITypeResolutionService));
            Type dataSourcetype = ts.GetType("ESRI.ArcGIS.Mobile.DataSource, ESRI.ArcGIS.Mobile");
            ISelectionService ss = (ISelectionService)GetService(typeof(ISelectionService));

            ICollection selectedComponents = ss.GetSelectedComponents();

            try
            {
                bool acceptDrop = false;

                foreach (object comp in selectedComponents)
                {
                    acceptDrop = dataSourcetype.IsInstanceOfType(comp);
                    if (acceptDrop)
                    {
                        break;
                    }
                }

                if (acceptDrop == false)
                {
                    return;
                }

                de.Effect = DragDropEffects.Copy;
            }
            finally
            {
                base.OnDragEnter(de);
            }
        }
        #endregion

        #region MapDesignerActionList

        /// <summary>
        /// Smart-tag panel for the Map; each item is tied by name to one of the public methods
        /// below, each of which opens the editor for one Map property.
        /// </summary>
        private class MapDesignerActionList : DesignerActionList
        {
            MapDesigner m_mapDesigner;
            public MapDesignerActionList(MapDesigner designer)
                : base(designer.Component)
            {
                m_mapDesigner = designer;
            }

            public override DesignerActionItemCollection GetSortedActionItems()
            {
                DesignerActionItemCollection items = new DesignerActionItemCollection();

                // The string names the method invoked by reflection, so renaming
                // InvokeDataSourcesDialog without changing this string breaks the item; the same
                // holds for the two items below.
                items.Add(new DesignerActionMethodItem(this, "InvokeDataSourcesDialog", "DataSources...", "Map", "The associated DataSources.", true));
                items.Add(new DesignerActionMethodItem(this, "InvokeMapActionsDialog", "MapActions...", "Map", "The collection of MapActions.", true));
                items.Add(new DesignerActionMethodItem(this, "InvokeMapGraphicLayersDialog", "MapGraphicLayers...", "Map", "The collection of MapGraphicLayers.", true));
                return items;
            }

            public void InvokeDataSourcesDialog()
            {
                // Passes the designer, the Map and the property name, so the editor opens for that
                // property of the Map.
                EditorServiceContext.EditValue(m_mapDesigner, Component, "DataSources");
            }

            public void InvokeMapActionsDialog()
            {
                EditorServiceContext.EditValue(m_mapDesigner, Component, "MapActions");
            }

            public void InvokeMapGraphicLayersDialog()
            {
                EditorServiceContext.EditValue(m_mapDesigner, Component, "MapGraphicLayers");
            }
        }

        #endregion 
    }
}
