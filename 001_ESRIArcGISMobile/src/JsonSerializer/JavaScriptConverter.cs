using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.JsonSerializer
{
    /// <summary>
    /// Provides a base class for converting between CLR types and a custom
    /// JavaScript representation.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public abstract class JavaScriptConverter
    {
        /// <summary>
        /// When overridden in a derived class, builds an object of the specified
        /// type from a custom JSON string representation.
        /// </summary>
        /// <param name="dictionary">The dictionary that represents a custom JSON structure.</param>
        /// <param name="type">The type of the resulting object.</param>
        /// <param name="serializer">A JavaScriptSerializer that is used for serialization.</param>
        /// <returns>The created object.</returns>
        public abstract object Deserialize(IDictionary<string, object> dictionary, Type type, JavaScriptSerializer serializer);

        /// <summary>
        /// When overridden in a derived class, serializes an object into a dictionary
        /// that represents a custom JSON structure.
        /// </summary>
        /// <param name="obj">The object to serialize.</param>
        /// <param name="serializer">A JavaScriptSerializer that is used for serialization.</param>
        /// <returns>An object that implements the <see cref="IDictionary"/> interface.</returns>
        public abstract IDictionary<string, object> Serialize(object obj, JavaScriptSerializer serializer);

        /// <summary>
        /// When overridden in a derived class, gets a list of types that are
        /// supported by the converter.
        /// </summary>
        public abstract IEnumerable<Type> SupportedTypes { get; }
    }
}
