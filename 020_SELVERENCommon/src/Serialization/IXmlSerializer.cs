/*
 * Defines serialization contracts. ISerializer reads and writes an object of type T through a file
 * path or stream, and IXmlSerializer adds overloads for text and XML readers and writers, a check
 * for whether a reader can be deserialized, and variants taking namespace declarations and an
 * encoding style.
 */
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace SELVEREN.Common.Serialization
{
    public interface ISerializer<T>
    {
        T Deserialize(string filePath);
        T Deserialize(Stream stream);

        void Serialize(Stream stream, T objectToSerialize);
        void Serialize(string filePath, T objectToSerialize);
    }

    public interface IXmlSerializer<T> : ISerializer<T>
    {

        /// <summary>
        /// Lets a caller test whether the reader's content fits T before calling Deserialize.
        /// </summary>
        bool CanDeserialize(XmlReader xmlReader);
        T Deserialize(TextReader textReader);
        T Deserialize(XmlReader xmlReader);
        T Deserialize(XmlReader xmlReader, string encodingStyle);
                
        void Serialize(TextWriter textWriter, T objectToSerialize);
        void Serialize(XmlWriter xmlWriter, T objectToSerialize);


        /// <summary>
        /// The XmlSerializerNamespaces overloads decide which prefixes and namespace URIs are
        /// declared in the written XML.
        /// </summary>
        void Serialize(string filePath, T objectToSerialize, XmlSerializerNamespaces namespaces);
        void Serialize(Stream stream, T objectToSerialize, XmlSerializerNamespaces namespaces);
        void Serialize(TextWriter textWriter, T objectToSerialize, XmlSerializerNamespaces namespaces);
        void Serialize(XmlWriter xmlWriter, T objectToSerialize, XmlSerializerNamespaces namespaces);
        void Serialize(XmlWriter xmlWriter, T objectToSerialize, XmlSerializerNamespaces namespaces, string encodingStyle);
    }
}
