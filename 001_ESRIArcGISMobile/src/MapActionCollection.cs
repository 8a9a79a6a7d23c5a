/*
 * Keeps each MapAction's link to the owning Map in step with its membership: inserting or
 * replacing calls SetMap with the map, removing or clearing calls SetMap(null), and after each
 * base list change the Map is told through OnMapActionsListChanged with the change type and index.
 */
using System;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MapActions;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// A collection of <see cref="MapAction"/> objects attached to a <see cref="Map"/>.
    /// </summary>
    public class MapActionCollection : Collection<MapAction>
    {
        Map m_map;

        internal MapActionCollection(Map map)
        {
            m_map = map;
        }

        internal Map Map
        {
            get { return m_map; }
        }

        private void OnListChanged(ListChangedType type, int index)
        {
            m_map.OnMapActionsListChanged(type, index);
        }

        protected override void ClearItems()
        {
            // Detach every action first, while the list can still be enumerated; after
            // base.ClearItems it is empty.
            foreach (MapAction mapAction in this)
            {
                mapAction.SetMap(null);
            }

            base.ClearItems();

            // Reset carries -1 because a clear affects no single position.
            OnListChanged(ListChangedType.Reset, -1);
        }

        protected override void InsertItem(int index, MapAction item)
        {
            item.SetMap(Map);

            base.InsertItem(index, item);

            OnListChanged(ListChangedType.ItemAdded, index);
        }

        protected override void SetItem(int index, MapAction item)
        {
            // Reassigning the same instance does nothing, so the action is not detached while it
            // stays in the list and no ItemChanged is raised.
            if (item == this[index])
            {
                return;
            }

            item.SetMap(Map);

            MapAction oldViewAction = this[index];
            oldViewAction.SetMap(null);

            base.SetItem(index, item);

            OnListChanged(ListChangedType.ItemChanged, index);
        }

        protected override void RemoveItem(int index)
        {
            this[index].SetMap(null);

            base.RemoveItem(index);

            OnListChanged(ListChangedType.ItemDeleted, index);
        }

        /// <summary>
        /// Gets the first <see cref="MapAction"/> of a particular type in the MapActionCollection. 
        /// </summary>
        /// <param name="type"></param>
        /// <returns></returns>
        public MapAction GetFirstMapActionOfType(Type type)
        {
            foreach (MapAction action in this)
            {
                // An exact type match is needed, so a subclass of the given type does not count;
                // null is returned when nothing matches.
                if (action.GetType() == type)
                {
                    return action;
                }
            }

            return null;
        }
    }
}
