using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace SELVEREN.Common.Serialization
{
    /// <summary>
    /// Typed wrapper around System.Xml.Serialization.XmlSerializer for T. Every read is cast back
    /// to T, and every overload delegates to the single inner serializer.
    /// </summary>
    public class XmlSerializer<T> : IXmlSerializer<T>, ISerializer<T>
    {
        /// <summary>
        /// Building an XmlSerializer generates serialization code for the type and is costly. Reuse
        /// one wrapper instance rather than creating one per call.
        /// </summary>
        private readonly System.Xml.Serialization.XmlSerializer _serializer;

        #region Constructor
        /// <summary>
        /// Default constructor (Does not specify any extra types).
        /// </summary>
        public XmlSerializer()
        {
            _serializer = new System.Xml.Serialization.XmlSerializer(typeof (T));
        }

        /// <summary> Specify extra types. </summary>
        /// <param name="extraTypes">Array of all additional types to be recognized by the serializer</param>
        public XmlSerializer(Type[] extraTypes)
        {
            // Extra types let derived classes, or values held in members declared as a base type
            // or object, be written and read. Without them those values throw
            // InvalidOperationException.
            _serializer = new System.Xml.Serialization.XmlSerializer(typeof(T), extraTypes);
        } 
        #endregion

        /// <summary>
        /// Only checks whether the reader is positioned on an element the serializer can read as
        /// its root. It does not validate the rest of the document.
        /// </summary>
        public bool CanDeserialize(XmlReader xmlReader)
        {
            return _serializer.CanDeserialize(xmlReader);
        }

        #region Deserialize methods
        /// <summary>
        /// Deserializes the file at the specified filePath
        /// </summary>
        /// <param name="filePath">The path to the file to deserialize</param>
        /// <returns>The object contained within the file</returns>
        public T Deserialize(string filePath)
        {
            // The file is opened read-only with FileShare.Read, so other readers can hold it open
            // at the same time. FileMode.Open throws FileNotFoundException when the file is
            // missing.
            using (FileStream fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                return Deserialize(fileStream);
            }
        }

        /// <summary>
        /// Deserializes the contents of a stream
        /// </summary>
        /// <param name="stream">The stream from which to read the serialized data</param>
        /// <returns>The object contained within the stream.</returns>
        public T Deserialize(Stream stream)
        {
            // Malformed or unexpected XML surfaces as an InvalidOperationException, with the XML
            // problem as its inner exception. The stream is left open for the caller to dispose.
            return (T)_serializer.Deserialize(stream);
        }

        /// <summary>
        /// Deserializes the specified text reader.
        /// </summary>
        /// <param name="textReader">The text reader.</param>
        /// <returns>The object contained within the <c>TextReader</c></returns>
        public T Deserialize(TextReader textReader)
        {
            return (T)_serializer.Deserialize(textReader);
        }

        /// <summary>
        /// Deserializes the specified XML reader.
        /// </summary>
        /// <param name="xmlReader">The XML reader.</param>
        /// <returns> the object contained within the <c>XmlReader</c></returns>
        public T Deserialize(XmlReader xmlReader)
        {
            return (T)_serializer.Deserialize(xmlReader);
        }

        /// <summary>
        /// Deserializes the specified XML reader.
        /// </summary>
        /// <param name="xmlReader">The XML reader.</param>
        /// <param name="encodingStyle">The encoding style.</param>
        /// <returns>The object contained within the <c>XmlReader</c></returns>
        public T Deserialize(XmlReader xmlReader, string encodingStyle)
        {
            // The encoding style applies to SOAP-encoded XML. Pass null for literal XML.
            return (T)_serializer.Deserialize(xmlReader, encodingStyle);
        } 
        #endregion


        #region Serialize Methods
        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> with the specified <paramref name="filePath" />.
        /// </summary>
        /// <param name="filePath">The file path where the object is to be serialized.</param>
        /// <param name="objectToSerialize">The object to serialize</param>
        public void Serialize(string filePath, T objectToSerialize)
        {
            // FileMode.Create truncates an existing file or creates a new one. The directory must
            // already exist. If serialization throws partway, the file is left holding partial
            // content.
            using (FileStream fileStream = new FileStream(filePath, FileMode.Create))
            {
                Serialize(fileStream, objectToSerialize);
            }

        }

        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> with the specified <paramref name="stream"/> as its container.
        /// </summary>
        /// <param name="stream">The stream which it will save the object into.</param>
        /// <param name="objectToSerialize">The object to serialize</param>
        public void Serialize(Stream stream, T objectToSerialize)
        {
            // The stream is neither closed nor rewound. The caller owns it.
            _serializer.Serialize(stream, objectToSerialize);
        }

        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> to the specified <paramref name="textWriter"/>.
        /// </summary>
        /// <param name="textWriter"><c>Textwriter</c> to write the <c>object</c></param>
        /// <param name="objectToSerialize">Object to serialize to the <paramref name="textWriter"/></param>
        public void Serialize(TextWriter textWriter, T objectToSerialize)
        {
            _serializer.Serialize(textWriter, objectToSerialize);
        }
        

        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> to the specified <paramref name="xmlWriter"/>
        /// </summary>
        /// <param name="xmlWriter"></param>
        /// <param name="objectToSerialize"></param>
        public void Serialize(XmlWriter xmlWriter, T objectToSerialize)
        {
            _serializer.Serialize(xmlWriter, objectToSerialize);
        }

        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> with the specified <paramref name="filePath"/>.
        /// </summary>
        /// <param name="filePath">The file path where the object is to be serialized.</param>
        /// <param name="objectToSerialize">The object to serialize</param>
        /// <param name="namespaces">XmlSerializerNamespace instance to specify all namespaces</param>
        public void Serialize(string filePath, T objectToSerialize, XmlSerializerNamespaces namespaces)
        {
            // Same truncation and directory rules as the overload without namespaces.
            using (FileStream fileStream = new FileStream(filePath, FileMode.Create))
            {
                Serialize(fileStream, objectToSerialize, namespaces);
            }

        }

        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> with the specified <paramref name="stream"/> as its container.
        /// </summary>
        /// <param name="stream">The stream which it will save the object into.</param>
        /// <param name="objectToSerialize">The object to serialize</param>
        /// <param name="namespaces">XmlSerializerNamespace instance to specify all namespaces</param>
        public void Serialize(Stream stream, T objectToSerialize, XmlSerializerNamespaces namespaces)
        {
            // The namespaces decide which prefixes are declared on the root element. Null means
            // the serializer chooses its default prefixes.
            _serializer.Serialize(stream, objectToSerialize, namespaces);
        }

        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> to the specified <paramref name="textWriter"/>.
        /// </summary>
        /// <param name="textWriter"><c>Textwriter</c> to write the <c>object</c></param>
        /// <param name="objectToSerialize">Object to serialize to the <paramref name="textWriter"/></param>
        /// <param name="namespaces">XmlSerializerNamespace instance to specify all namespaces</param>
        public void Serialize(TextWriter textWriter, T objectToSerialize, XmlSerializerNamespaces namespaces)
        {
            _serializer.Serialize(textWriter, objectToSerialize, namespaces);
        }


        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> to the specified <paramref name="xmlWriter"/>
        /// </summary>
        /// <param name="xmlWriter"></param>
        /// <param name="objectToSerialize"></param>
        /// <param name="namespaces">XmlSerializerNamespace instance to specify all namespaces</param>
        public void Serialize(XmlWriter xmlWriter, T objectToSerialize, XmlSerializerNamespaces namespaces)
        {
            _serializer.Serialize(xmlWriter, objectToSerialize, namespaces);
        }

        /// <summary>
        /// Serializes the specified <paramref name="objectToSerialize"/> to the specified <paramref name="xmlWriter"/>
        /// </summary>
        /// <param name="xmlWriter">The XmlWriter used to write the XML document.</param>
        /// <param name="objectToSerialize">The object to serialize.</param>
        /// <param name="namespaces">XmlSerializerNamespace instance to specify all namespaces</param>
        /// <param name="encodingStyle">The encoding style of the serialized XML</param>
        public void Serialize(XmlWriter xmlWriter, T objectToSerialize, XmlSerializerNamespaces namespaces, string encodingStyle)
        {
            _serializer.Serialize(xmlWriter, objectToSerialize, namespaces, encodingStyle);
        } 
        #endregion
    }
}
