/*
 * Parsing goes through Parse, which checks the text length, reads decimals as decimal, leaves
 * date-like strings as strings and limits nesting depth. ToType then either builds the plain
 * dictionary and list shape itself or hands off to Newtonsoft. CreateSerializer builds a new
 * Newtonsoft serializer on every call. Its converters are ordered: registered converters first,
 * then one for object-typed members, then the type-id converter if a resolver was given. Because
 * Newtonsoft uses the first converter that accepts a type, registered converters take precedence.
 * Serialize writes through the same serializer and checks the length of the finished text.
 */
using System;
using System.Text;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;

namespace ESRI.ArcGIS.Mobile.JsonSerializer
{
	/// <summary>
	/// Reads and writes JSON the way the REST clients of this assembly expect it: a JSON object comes
	/// back as Dictionary&lt;string, object&gt;, an array as ArrayList, a whole number as int (long when
	/// it does not fit), a number with a fraction or exponent as decimal (double when it does not
	/// fit), or, when a type is asked for, as that type, whose members are matched without regard to
	/// case and set even through non-public setters. The parsing and writing are done by
	/// Newtonsoft.Json.
	/// </summary>
	public class JavaScriptSerializer
	{
        /// <summary>
        /// Optional; without one, no "__type" member is read or written.
        /// </summary>
        private readonly JavaScriptTypeResolver _resolver;
        /// <summary>
        /// Converters are only ever added. CreateSerializer reads the list on each call, so
        /// converters registered later apply to every following call.
        /// </summary>
        private readonly List<JavaScriptConverter> _converters = new List<JavaScriptConverter>();
        /// <summary>
        /// 2,097,152 characters, that is, 2 × 1024 × 1024.
        /// </summary>
        private int _maxJsonLength = 2097152;
        /// <summary>
        /// Passed to Newtonsoft as MaxDepth for both reading and conversion.
        /// </summary>
        private int _recursionLimit = 100;

        public JavaScriptSerializer()
        {
        }

        public JavaScriptSerializer(JavaScriptTypeResolver resolver)
        {
            _resolver = resolver;
        }

        /// <summary>
        /// The longest JSON text accepted or written, in characters.
        /// </summary>
        public int MaxJsonLength
        {
            get { return _maxJsonLength; }
            set
            {
                // Zero and negative limits are rejected; the old value is kept.
                if (value < 1)
                {
                    throw new ArgumentOutOfRangeException("value");
                }
                _maxJsonLength = value;
            }
        }

        /// <summary>
        /// The deepest nesting of objects and arrays accepted.
        /// </summary>
        public int RecursionLimit
        {
            get { return _recursionLimit; }
            set
            {
                if (value < 1)
                {
                    throw new ArgumentOutOfRangeException("value");
                }
                _recursionLimit = value;
            }
        }

        public void RegisterConverters(IEnumerable<JavaScriptConverter> converters)
        {
            if (converters == null)
            {
                throw new ArgumentNullException("converters");
            }
            // Order is kept, and earlier registrations win when two converters accept the same
            // type.
            _converters.AddRange(converters);
        }

        public T Deserialize<T>(string input)
        {
            return (T)Deserialize(input, typeof(T));
        }

        public object Deserialize(string input, Type targetType)
        {
            if (input == null)
            {
                throw new ArgumentNullException("input");
            }
            if (targetType == null)
            {
                throw new ArgumentNullException("targetType");
            }
            JToken token = Parse(input);
            return ToType(token, targetType);
        }

        public object DeserializeObject(string input)
        {
            if (input == null)
            {
                throw new ArgumentNullException("input");
            }
            // Always produces the plain shape; registered converters and the resolver are not
            // used.
            return ToPlain(Parse(input));
        }

        public object ConvertToType(object obj, Type targetType)
        {
            if (obj == null)
            {
                return null;
            }
            // Round-trips the object through a JSON token with the full serializer, so converters
            // and "__type" apply on both the writing and the reading side. A null object yields
            // null.
            return ToType(JToken.FromObject(obj, CreateSerializer()), targetType);
        }

        public T ConvertToType<T>(object obj)
        {
            return (T)ConvertToType(obj, typeof(T));
        }

        public string Serialize(object obj)
        {
            StringBuilder output = new StringBuilder();
            Serialize(obj, output);
            return output.ToString();
        }

        public void Serialize(object obj, StringBuilder output)
        {
            if (output == null)
            {
                throw new ArgumentNullException("output");
            }
            // The length is checked on the finished text, so an oversized result throws and leaves
            // output untouched.
            using (StringWriter writer = new StringWriter(CultureInfo.InvariantCulture))
            {
                CreateSerializer().Serialize(writer, obj);
                string text = writer.ToString();
                if (text.Length > _maxJsonLength)
                {
                    throw new InvalidOperationException("The JSON text is longer than MaxJsonLength.");
                }
                output.Append(text);
            }
        }

        private JToken Parse(string input)
        {
            // Checked before parsing, so oversized input is refused without being read.
            if (input.Length > _maxJsonLength)
            {
                throw new ArgumentException("The JSON text is longer than MaxJsonLength.", "input");
            }
            try
            {
                using (JsonTextReader reader = new JsonTextReader(new StringReader(input)))
                {
                    // Decimal keeps written fractions such as 0.1 exact, and
                    // DateParseHandling.None leaves ISO-looking strings as strings.
                    reader.FloatParseHandling = FloatParseHandling.Decimal;
                    reader.DateParseHandling = DateParseHandling.None;
                    reader.MaxDepth = _recursionLimit;
                    JToken token = JToken.ReadFrom(reader);
                    // Only comments may follow the first value, so input like "1 2" is rejected.
                    while (reader.Read())
                    {
                        if (reader.TokenType != JsonToken.Comment)
                        {
                            throw new ArgumentException("Invalid JSON primitive after the end of the value.", "input");
                        }
                    }
                    return token;
                }
            }
            catch (Newtonsoft.Json.JsonException ex)
            {
                // Reader errors, including exceeding the depth limit, surface as ArgumentException
                // with the Newtonsoft exception as inner.
                throw new ArgumentException(ex.Message, "input", ex);
            }
        }

        private object ToType(JToken token, Type targetType)
        {
            // JSON null gives null for any target type, including value types, whose generic
            // callers then cast it.
            if (token == null || token.Type == JTokenType.Null || token.Type == JTokenType.Undefined)
            {
                return null;
            }
            if (targetType == typeof(object) || targetType == typeof(Dictionary<string, object>) ||
                targetType == typeof(IDictionary<string, object>) || targetType == typeof(ArrayList) ||
                targetType == typeof(IDictionary) || targetType == typeof(IList) || targetType == typeof(object[]))
            {
                object plain = ToPlain(token);
                // An array asked for as object[] is copied out of the ArrayList.
                if (targetType == typeof(object[]) && plain is ArrayList)
                {
                    return ((ArrayList)plain).ToArray();
                }
                // A mismatched shape throws. For example, a JSON array asked for as IDictionary
                // gives an ArrayList, which is not an IDictionary; a target of object accepts any
                // shape.
                if (plain != null && !targetType.IsInstanceOfType(plain))
                {
                    throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture,
                        "Cannot convert a JSON {0} to {1}.", token.Type, targetType));
                }
                return plain;
            }
            try
            {
                // Every other target goes through Newtonsoft with this serializer's converters,
                // and its errors are rethrown as InvalidOperationException.
                return token.ToObject(targetType, CreateSerializer());
            }
            catch (Newtonsoft.Json.JsonException ex)
            {
                throw new InvalidOperationException(ex.Message, ex);
            }
        }

        private Newtonsoft.Json.JsonSerializer CreateSerializer()
        {
            Newtonsoft.Json.JsonSerializer serializer = new Newtonsoft.Json.JsonSerializer();
            serializer.ContractResolver = new AnySetterContractResolver();
            serializer.Culture = CultureInfo.InvariantCulture;
            serializer.FloatParseHandling = FloatParseHandling.Decimal;
            serializer.DateParseHandling = DateParseHandling.None;
            serializer.MaxDepth = _recursionLimit;
            // JSON members with no matching property are skipped instead of failing.
            serializer.MissingMemberHandling = MissingMemberHandling.Ignore;
            // An object graph that refers back to itself throws instead of being cut off.
            serializer.ReferenceLoopHandling = ReferenceLoopHandling.Error;
            // Registered converters go first so they take precedence over the two built-in ones.
            foreach (JavaScriptConverter converter in _converters)
            {
                serializer.Converters.Add(new ConverterAdapter(converter, this));
            }
            serializer.Converters.Add(new PlainObjectConverter());
            if (_resolver != null)
            {
                serializer.Converters.Add(new TypeIdConverter(_resolver, this));
            }
            return serializer;
        }

        /// <summary>
        /// Turns a parsed value into dictionaries, array lists and primitives.
        /// </summary>
        internal static object ToPlain(JToken token)
        {
            if (token == null)
            {
                return null;
            }
            switch (token.Type)
            {
                case JTokenType.Object:
                    Dictionary<string, object> dictionary = new Dictionary<string, object>();
                    foreach (JProperty property in ((JObject)token).Properties())
                    {
                        dictionary[property.Name] = ToPlain(property.Value);
                    }
                    return dictionary;
                case JTokenType.Array:
                    ArrayList list = new ArrayList();
                    foreach (JToken item in (JArray)token)
                    {
                        list.Add(ToPlain(item));
                    }
                    return list;
                case JTokenType.Integer:
                    object value = ((JValue)token).Value;
                    // For example, 42 becomes int and 3000000000, which does not fit in an int,
                    // stays long.
                    if (value is long)
                    {
                        long number = (long)value;
                        if (number >= int.MinValue && number <= int.MaxValue)
                        {
                            return (int)number;
                        }
                        return number;
                    }
                    if (value is System.Numerics.BigInteger)
                    {
                        // Integers too large for long become double and lose their low digits.
                        return (double)(System.Numerics.BigInteger)value;
                    }
                    return value;
                case JTokenType.Float:
                    // Whatever the reader produced for the number, normally decimal because of the
                    // float handling set above.
                    return ((JValue)token).Value;
                case JTokenType.Null:
                case JTokenType.Undefined:
                    return null;
                case JTokenType.Date:
                case JTokenType.String:
                case JTokenType.Boolean:
                case JTokenType.Guid:
                case JTokenType.Uri:
                case JTokenType.TimeSpan:
                case JTokenType.Bytes:
                    return ((JValue)token).Value;
                default:
                    // Any other token kind comes back as its JSON text.
                    return token.ToString();
            }
        }

        /// <summary>
        /// Members are matched without regard to case (Newtonsoft's reading already does that) and
        /// properties with a non-public setter are written too, as the REST result classes set
        /// their properties internally.
        /// </summary>
        private sealed class AnySetterContractResolver : DefaultContractResolver
        {
            protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
            {
                JsonProperty property = base.CreateProperty(member, memberSerialization);
                PropertyInfo info = member as PropertyInfo;
                // Only properties that the base resolver marks read-only but that have a setter of
                // any access are made writable; fields and getter-only properties are left alone.
                if (!property.Writable && info != null && info.GetSetMethod(true) != null)
                {
                    property.Writable = true;
                }
                return property;
            }
        }

        /// <summary>
        /// Members typed object receive dictionaries, array lists and primitives, not parsed tokens.
        /// </summary>
        private sealed class PlainObjectConverter : JsonConverter
        {
            public override bool CanConvert(Type objectType)
            {
                // Only members declared exactly as object, not any other type.
                return objectType == typeof(object);
            }

            /// <summary>
            /// Writing falls back to Newtonsoft's default, so this converter only affects reading.
            /// </summary>
            public override bool CanWrite
            {
                get { return false; }
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, Newtonsoft.Json.JsonSerializer serializer)
            {
                // Loads the whole subtree first, then converts it, so an object-typed member
                // receives dictionaries, ArrayLists, ints and decimals.
                return ToPlain(JToken.Load(reader));
            }

            public override void WriteJson(JsonWriter writer, object value, Newtonsoft.Json.JsonSerializer serializer)
            {
                throw new NotSupportedException();
            }
        }

        private sealed class ConverterAdapter : JsonConverter
        {
            private readonly JavaScriptConverter _converter;
            private readonly JavaScriptSerializer _owner;

            public ConverterAdapter(JavaScriptConverter converter, JavaScriptSerializer owner)
            {
                _converter = converter;
                _owner = owner;
            }

            public override bool CanConvert(Type objectType)
            {
                // A converter also handles subclasses of its supported types. A null
                // SupportedTypes list means it handles nothing.
                IEnumerable<Type> supported = _converter.SupportedTypes;
                if (supported == null)
                {
                    return false;
                }
                foreach (Type type in supported)
                {
                    if (type.IsAssignableFrom(objectType))
                    {
                        return true;
                    }
                }
                return false;
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, Newtonsoft.Json.JsonSerializer serializer)
            {
                JToken token = JToken.Load(reader);
                // JSON null is returned as null without calling the converter.
                if (token.Type == JTokenType.Null)
                {
                    return null;
                }
                // Custom converters only accept JSON objects; an array or primitive at this point
                // throws.
                IDictionary<string, object> dictionary = ToPlain(token) as IDictionary<string, object>;
                if (dictionary == null)
                {
                    throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture,
                        "Cannot convert a JSON {0} to {1}.", token.Type, objectType));
                }
                return _converter.Deserialize(dictionary, objectType, _owner);
            }

            public override void WriteJson(JsonWriter writer, object value, Newtonsoft.Json.JsonSerializer serializer)
            {
                IDictionary<string, object> dictionary = _converter.Serialize(value, _owner);
                // The dictionary is written by a serializer without this adapter, so the converter
                // is not called again for its own result, and nested values get no "__type".
                JsonSerializerNoConverters(serializer).Serialize(writer, dictionary);
            }
        }

        /// <summary>
        /// With a type resolver, objects carry their type id in "__type": it is written for every
        /// object whose type the resolver names, and read to choose the type made.
        /// </summary>
        private sealed class TypeIdConverter : JsonConverter
        {
            private const string TypeKey = "__type";
            private readonly JavaScriptTypeResolver _resolver;
            private readonly JavaScriptSerializer _owner;
            /// <summary>
            /// Per-thread flag. While it is set, CanConvert refuses every type on this thread, so
            /// JObject.FromObject below writes the value and all its nested objects with the
            /// default conversion instead of calling back into this converter.
            /// </summary>
            [ThreadStatic]
            private static bool _writing;

            public TypeIdConverter(JavaScriptTypeResolver resolver, JavaScriptSerializer owner)
            {
                _resolver = resolver;
                _owner = owner;
            }

            public override bool CanConvert(Type objectType)
            {
                // Leaves primitives, strings, decimals, enums and anything enumerable (lists,
                // dictionaries) to normal handling; only object-like types carry a type id.
                return !objectType.IsPrimitive && objectType != typeof(string) && objectType != typeof(decimal) &&
                    !typeof(IEnumerable).IsAssignableFrom(objectType) && !objectType.IsEnum && !_writing;
            }

            public override object ReadJson(JsonReader reader, Type objectType, object existingValue, Newtonsoft.Json.JsonSerializer serializer)
            {
                JToken token = JToken.Load(reader);
                JObject obj = token as JObject;
                Type type = objectType;
                // A "__type" must resolve to the requested type or a subtype, otherwise reading
                // throws. The member is then removed so it does not reach property matching.
                if (obj != null && obj[TypeKey] != null)
                {
                    Type resolved = _resolver.ResolveType((string)obj[TypeKey]);
                    if (resolved == null || !objectType.IsAssignableFrom(resolved))
                    {
                        throw new InvalidOperationException("The type id " + (string)obj[TypeKey] + " is not a " + objectType);
                    }
                    type = resolved;
                    obj.Remove(TypeKey);
                }
                // Members are read with a serializer that holds only the object-member converter,
                // so nested objects are built from their declared types without "__type" lookup or
                // registered converters.
                return JsonSerializerNoConverters(serializer).Deserialize(token.CreateReader(), type);
            }

            public override void WriteJson(JsonWriter writer, object value, Newtonsoft.Json.JsonSerializer serializer)
            {
                JObject obj;
                _writing = true;
                try
                {
                    // The finally block clears the flag even if writing throws, so later calls on
                    // the thread convert normally.
                    obj = JObject.FromObject(value, serializer);
                }
                finally
                {
                    _writing = false;
                }
                string id = _resolver.ResolveTypeId(value.GetType());
                // Types the resolver has no id for are written without "__type". AddFirst puts the
                // id ahead of the other members.
                if (id != null)
                {
                    obj.AddFirst(new JProperty(TypeKey, id));
                }
                obj.WriteTo(writer);
            }
        }

        private static Newtonsoft.Json.JsonSerializer JsonSerializerNoConverters(Newtonsoft.Json.JsonSerializer serializer)
        {
            // Copies the contract resolver, culture, number and date handling and depth, and adds
            // only the object-member converter, so none of the custom or type-id converters are
            // used.
            Newtonsoft.Json.JsonSerializer plain = new Newtonsoft.Json.JsonSerializer();
            plain.ContractResolver = serializer.ContractResolver;
            plain.Culture = serializer.Culture;
            plain.FloatParseHandling = serializer.FloatParseHandling;
            plain.DateParseHandling = serializer.DateParseHandling;
            plain.MaxDepth = serializer.MaxDepth;
            plain.Converters.Add(new PlainObjectConverter());
            return plain;
        }
	}
}
