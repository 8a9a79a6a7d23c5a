/*
 * Wraps the ArcGIS Editor behind IEsriEditor so that callers use its commands, layer list and
 * EditCompleted event through the interface, with each interface member passing straight through
 * to the inherited Editor member.
 */
using System;
using ESRI.ArcGIS.Client;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class EsriEditor : Editor, IEsriEditor
    {
        /// <summary>
        /// Returns this same object typed as Editor, for callers that need the library type rather
        /// than the interface.
        /// </summary>
        public Editor NativeEditor
        {
            get { return this; }
        }

        System.Windows.Input.ICommand IEsriEditor.EditVertices
        {
            get
            {
                return base.EditVertices;
            }
        }

        System.Windows.Input.ICommand IEsriEditor.Select
        {
            get
            {
                return base.Select;
            }
        }

        System.Windows.Input.ICommand IEsriEditor.CancelActive
        {
            get
            {
                return base.CancelActive;
            }
        }

        System.Collections.Generic.IEnumerable<string> IEsriEditor.LayerIDs
        {
            get
            {
                return base.LayerIDs;
            }
            set
            {
                // Writes through to Editor.LayerIDs, so the interface and the native editor see
                // the same layers.
                base.LayerIDs = value;
            }
        }

        System.Windows.Input.ICommand IEsriEditor.ClearSelection
        {
            get
            {
                return base.ClearSelection;
            }
        }

        System.Windows.Input.ICommand IEsriEditor.Add
        {
            get
            {
                return base.Add;
            }
        }

        System.Windows.Input.ICommand IEsriEditor.DeleteSelected
        {
            get
            {
                return base.DeleteSelected;
            }
        }

        event EventHandler<Editor.EditEventArgs> IEsriEditor.EditCompleted
        {
            // Handlers attach to the base event itself, so subscribing through the interface or
            // through NativeEditor reaches the same listeners.
            add { base.EditCompleted += value; }
            remove { base.EditCompleted -= value; }
        }
    }
}
