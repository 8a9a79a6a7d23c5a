/*
 * Design-time helpers that link a component being designed to another component of a named type,
 * plus a collection editor for data sources. The two Associate methods follow the same path:
 * resolve the type name through the host's type resolution service, take the first assignable
 * component in the container, optionally create one through the host, then store it in the named
 * property. AssociateComponent fills a single-valued property only while it is still null.
 * AssociateComponentToCollection appends to an IList property instead. CompareTypesByName is the
 * sort comparison the collection editors use for their lists of new item types.
 */
using System;
using System.ComponentModel.Design;
using System.ComponentModel;
using System.Collections;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Designer
{
    /// <summary>
    /// Helper class.
    /// </summary>
    abstract class DesignerHelper
    {

        /// <summary>
        /// Does nothing when the named property does not exist or already holds a value, so an
        /// existing link is never overwritten; with create false it also does nothing when no
        /// matching component is found.
        /// </summary>
        public static void AssociateComponent(IDesigner designer, string associateTypeName, string propertyName, bool create)
        {
            IDesignerHost service = (IDesignerHost)designer.Component.Site.Container;
            if (service == null)
            {
                return;
            }

            PropertyDescriptor prop = TypeDescriptor.GetProperties(designer.Component)[propertyName];
            if (prop == null)
                return;

            object componentProp = prop.GetValue(designer.Component);
            if (componentProp != null)
            {
                return;
            }

            ITypeResolutionService ts = (ITypeResolutionService)service.GetService(typeof(ITypeResolutionService));
            // The name is assembly-qualified, so the type resolution service can resolve it from
            // the project's references.
            Type associateType = ts.GetType(associateTypeName);
            object comp2associate = null;

            // Takes the first assignable component in the container's enumeration order; with two
            // Map components on the form, the first one listed is linked.
            foreach (IComponent comp in service.Container.Components)
            {
                if (!associateType.IsAssignableFrom(comp.GetType()))
                {
                    continue;
                }

                comp2associate = comp;
                break;
            }

            if ((comp2associate == null) && (create == false))
            {
                return;
            }

            if (comp2associate == null)
            {
                // Created through the host so the new component is sited in the container and
                // shows up on the design surface.
                comp2associate = service.CreateComponent(associateType);
            }

            prop.SetValue(designer.Component, comp2associate);
        }

        /// <summary>
        /// Works like AssociateComponent, but the named property must hold an IList, and the
        /// component found or created is appended to that list.
        /// </summary>
        public static void AssociateComponentToCollection(IDesigner designer, string associateTypeName, string propertyName, bool create)
        {
            IDesignerHost service = (IDesignerHost)designer.Component.Site.Container;
            if (service == null)
            {
                return;
            }

            PropertyDescriptor propDesc = TypeDescriptor.GetProperties(designer.Component)[propertyName];
            if (propDesc == null)
                return;

            IList list = propDesc.GetValue(designer.Component) as IList;

            if (list == null)
                return;

            ITypeResolutionService ts = (ITypeResolutionService)service.GetService(typeof(ITypeResolutionService));
            Type associateType = ts.GetType(associateTypeName);
            object comp2associate = null;

            foreach (IComponent comp in service.Container.Components)
            {
                if (!associateType.IsAssignableFrom(comp.GetType()))
                {
                    continue;
                }

                comp2associate = comp;
                break;
            }

            if ((comp2associate == null) && (create == false))
            {
                return;
            }

            if (comp2associate == null)
            {
                comp2associate = service.CreateComponent(associateType);
            }

            list.Add(comp2associate);
        }


        /// <summary>
        /// Method to compares two <see cref="Type"/> by <see cref="Type.Name"/>. It is used 
        /// to sort <see cref="Type"/> lists in the <see cref="CollectionEditor"/>.
        /// </summary>
        /// <param name="x">A Type instance.</param>
        /// <param name="y">A Type instance.</param>
        public static int CompareTypesByName(Type x, Type y)
        {
            // Compares only the simple names with the culture-sensitive string comparison, so
            // types that share a Name in different namespaces compare as equal.
            return x.Name.CompareTo(y.Name);
        }
    }

    /// <summary>
    /// Collection editor that offers every concrete type the discovery service reports for the
    /// DataSource base type as a choice of new item.
    /// </summary>
    class DataSourceCollectionEditor : CollectionEditor
    {
        #region fields
        /// <summary>
        /// Reused across calls and cleared each time CreateNewItemTypes runs.
        /// </summary>
        private List<Type> m_types = new List<Type>(5);
        #endregion fields



        #region constructor
        public DataSourceCollectionEditor(Type type)
            : base(type)
        { }
        #endregion

        #region override stuff

        protected override Type[] CreateNewItemTypes()
        {
            ITypeResolutionService typeResolution = (ITypeResolutionService)GetService(typeof(ITypeResolutionService));
            Type baseType = typeResolution.GetType("ESRI.ArcGIS.Mobile.DataSource, ESRI.ArcGIS.Mobile");

            ITypeDiscoveryService discovery = (ITypeDiscoveryService)GetService(typeof(ITypeDiscoveryService));
            // Passing false leaves GAC assemblies in the discovery results.
            ICollection types = discovery.GetTypes(baseType, false);

            m_types.Clear();
            foreach (Type t in types)
            {
                if (t.IsAbstract)
                {
                    continue;
                }

                m_types.Add(t);
            }

            // Returns null rather than an empty array when discovery yields no concrete type.
            if (m_types.Count <= 0)
            {
                return null;
            }

            return m_types.ToArray();
        }

        /// <summary>
        /// Left empty so that removing an entry in the editor does not destroy the component; it
        /// stays in the container.
        /// </summary>
        protected override void DestroyInstance(object instance)
        {
        }
        #endregion
    }
}
