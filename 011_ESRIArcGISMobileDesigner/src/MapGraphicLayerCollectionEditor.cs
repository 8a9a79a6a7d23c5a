/*
 * Collection editor offering concrete MapGraphicLayer subclasses as new item types. It builds the
 * list from the discovery service and sorts it by simple type name.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.Design;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class MapGraphicLayerCollectionEditor : CollectionEditor
    {
        public MapGraphicLayerCollectionEditor(Type type)
            : base(type)
        { 
        }

        protected override Type[] CreateNewItemTypes()
        {
            ITypeResolutionService typeResolution = (ITypeResolutionService)GetService(typeof(ITypeResolutionService));
            Type baseType = typeResolution.GetType("ESRI.ArcGIS.Mobile.MapGraphicLayer, ESRI.ArcGIS.Mobile");

            ITypeDiscoveryService discovery = (ITypeDiscoveryService)GetService(typeof(ITypeDiscoveryService));
            ICollection types = discovery.GetTypes(baseType, false);

            List<Type> list = new List<Type>(types.Count);
            foreach (Type t in types)
            {
                if (!t.IsAbstract)
                {
                    list.Add(t);
                }
            }

            // Returns null rather than an empty array when no concrete subclass is found.
            if (list.Count <= 0)
            {
                return null;
            }

            // The sort happens only on the non-empty path, so an empty result never reaches it.
            list.Sort(DesignerHelper.CompareTypesByName);

            return list.ToArray();
        }
    }
}
