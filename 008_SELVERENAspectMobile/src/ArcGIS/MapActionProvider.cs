/*
 * Keeps one MapAction instance per requested type. The first request for a type creates it with
 * the type's parameterless constructor, and every later request for that type returns the same
 * cached instance. The non-generic overload first checks that the type derives from MapAction.
 */
namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    using System;
    using System.Collections.Generic;
    using ESRI.ArcGIS.Mobile.WinForms;

    public class MapActionProvider
    {
        private readonly Dictionary<Type, MapAction> _actions = new Dictionary<Type, MapAction>();

        public MapAction GetMapAction<T>()
            where T : MapAction
        {
            Type type = typeof (T);

            return GetMapActionInternal(type);
        }

        public MapAction GetMapAction(Type type)
        {
            // A null type also fails this check, because IsAssignableFrom(null) returns false, so
            // it gets the same ArgumentException.
            if (!typeof (MapAction).IsAssignableFrom(type))
            {
                throw new ArgumentException("The type must be a map action");
            }

            return GetMapActionInternal(type);
        }

        private MapAction GetMapActionInternal(Type type)
        {
            if (!_actions.ContainsKey(type))
            {
                // Activator.CreateInstance needs a public parameterless constructor; an abstract
                // type or a type without one throws here, and nothing is cached for it.
                _actions.Add(type, (MapAction) Activator.CreateInstance(type));
            }

            return _actions[type];
        }
    }
}
