/*
 * Collection editor offering MapAction subclasses as new item types. It builds the list from the
 * discovery service and drops abstract and non-public types. It also drops any type that a device
 * platform check rejects. The result is sorted by simple type name.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.ComponentModel;
using Microsoft.CompactFramework.Build;
using System.Reflection;

namespace ESRI.ArcGIS.Mobile.Designer
{
    class MapActionCollectionEditor : CollectionEditor
    {
        public MapActionCollectionEditor(Type type)
            : base(type)
        { 
        }

        /// <summary>
        /// Returns true whenever a needed service or the device metadata assembly is unavailable,
        /// so types are filtered out only when device metadata is actually found and lacks them.
        /// </summary>
        private bool IsPlatformSupported(Type instanceType)
        {
            IAsmmetaBindingService asmmetaBindingService = (IAsmmetaBindingService)GetService(typeof(IAsmmetaBindingService));

            if (asmmetaBindingService == null)
            {
                // outside of VS and CF
                return true;
            }

            IDeviceTypeResolutionService deviceResolver = (IDeviceTypeResolutionService)GetService(typeof(IDeviceTypeResolutionService));
            if (deviceResolver == null)
            {
                // perhaps not on CF
                return true;
            }

            // Loads the metadata assembly matching the type's assembly for the current device
            // platform.
            Assembly assembly = asmmetaBindingService.LoadAsmMetaAssembly(instanceType.Assembly.GetName(), deviceResolver);
            if (assembly == null)
            {
                return true;
            }

            // A type is supported only if the metadata assembly contains a type with the same full
            // name.
            return assembly.GetType(instanceType.FullName) != null;
        }

        protected override Type[] CreateNewItemTypes()
        {
            ITypeResolutionService typeResolution = (ITypeResolutionService)GetService(typeof(ITypeResolutionService));
            Type baseType = typeResolution.GetType("ESRI.ArcGIS.Mobile.MapActions.MapAction, ESRI.ArcGIS.Mobile");

            ITypeDiscoveryService discovery = (ITypeDiscoveryService)GetService(typeof(ITypeDiscoveryService));
            ICollection types = discovery.GetTypes(baseType, false);

            List<Type> list = new List<Type>(types.Count);
            foreach (Type t in types)
            {
                // The platform check runs only for public concrete types, so the costlier assembly
                // lookup is skipped for types that are filtered out anyway.
                if (!t.IsAbstract && t.IsPublic)
                {
                    if (!IsPlatformSupported(t))
                    {
                        continue;
                    }
                    list.Add(t);
                }
            }

            // Unlike the data source and graphic layer editors, this returns an empty array rather
            // than null when nothing qualifies.
            list.Sort(DesignerHelper.CompareTypesByName);
            return list.ToArray();
        }
    }
}
