using System;
using System.Text;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using WebSerialization = System.Web.Script.Serialization;

namespace ESRI.ArcGIS.Mobile.JsonSerializer
{
	/// <summary>
	/// Reads and writes JSON. JSON objects come back as Dictionary&lt;string, object&gt;, arrays as
	/// ArrayList, or as the properties of the type asked for. The work is handed on to the
	/// framework's JSON serializer.
	/// </summary>
	public class JavaScriptSerializer
	{
        private readonly WebSerialization.JavaScriptSerializer _serializer;

        public JavaScriptSerializer()
        {
            _serializer = new WebSerialization.JavaScriptSerializer();
        }

        public JavaScriptSerializer(JavaScriptTypeResolver resolver)
        {
            _serializer = resolver == null
                ? new WebSerialization.JavaScriptSerializer()
                : new WebSerialization.JavaScriptSerializer(new TypeResolverAdapter(resolver));
        }

        public int MaxJsonLength
        {
            get { return _serializer.MaxJsonLength; }
            set { _serializer.MaxJsonLength = value; }
        }

        public int RecursionLimit
        {
            get { return _serializer.RecursionLimit; }
            set { _serializer.RecursionLimit = value; }
        }

        public void RegisterConverters(IEnumerable<JavaScriptConverter> converters)
        {
            if (converters == null)
            {
                throw new ArgumentNullException("converters");
            }
            List<WebSerialization.JavaScriptConverter> adapters = new List<WebSerialization.JavaScriptConverter>();
            foreach (JavaScriptConverter converter in converters)
            {
                adapters.Add(new ConverterAdapter(converter, this));
            }
            _serializer.RegisterConverters(adapters);
        }

        public T Deserialize<T>(string input)
        {
            return _serializer.Deserialize<T>(input);
        }

        public object DeserializeObject(string input)
        {
            return _serializer.DeserializeObject(input);
        }

        public string Serialize(object obj)
        {
            return _serializer.Serialize(obj);
        }

        public void Serialize(object obj, StringBuilder output)
        {
            _serializer.Serialize(obj, output);
        }

        private sealed class TypeResolverAdapter : WebSerialization.JavaScriptTypeResolver
        {
            private readonly JavaScriptTypeResolver _resolver;

            public TypeResolverAdapter(JavaScriptTypeResolver resolver)
            {
                _resolver = resolver;
            }

            public override Type ResolveType(string id)
            {
                return _resolver.ResolveType(id);
            }

            public override string ResolveTypeId(Type type)
            {
                return _resolver.ResolveTypeId(type);
            }
        }

        private sealed class ConverterAdapter : WebSerialization.JavaScriptConverter
        {
            private readonly JavaScriptConverter _converter;
            private readonly JavaScriptSerializer _owner;

            public ConverterAdapter(JavaScriptConverter converter, JavaScriptSerializer owner)
            {
                _converter = converter;
                _owner = owner;
            }

            public override object Deserialize(IDictionary<string, object> dictionary, Type type, WebSerialization.JavaScriptSerializer serializer)
            {
                return _converter.Deserialize(dictionary, type, _owner);
            }

            public override IDictionary<string, object> Serialize(object obj, WebSerialization.JavaScriptSerializer serializer)
            {
                return _converter.Serialize(obj, _owner);
            }

            public override IEnumerable<Type> SupportedTypes
            {
                get { return _converter.SupportedTypes; }
            }
        }
	}
}
