/*
 * Groups several support types. The projection factories turn an optional area of interest into an
 * envelope and pass it to the implementation types. Alongside them are a list-backed growable
 * array, a least-recently-used cache and a monitor lock that is released on Dispose. The cache
 * pairs a dictionary with a linked list kept most recent first. A JSON pull tokenizer keeps all
 * its state in the parser: the text, a cursor, the current token and its text, and a stack of open
 * containers that decides whether the next string is a field name or a value. Callers call
 * NextToken repeatedly, read the Current accessors between calls, and use ResetParser to start
 * over on new text.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace aldeVio
{
    /// <summary>
    /// Takes coordinates from one spatial reference to another, through the geographic
    /// transformations between their datums when they differ.
    /// </summary>
    public abstract class ProjectionTransformation
    {
        /// <summary>
        /// The chain of datum transformations this projection uses. GetGeographicTransformations
        /// hands out this same object, not a copy, so changes a caller makes to it affect this
        /// transformation.
        /// </summary>
        internal CompositeGeographicTransformation m_geogTran;

        /// <summary>
        /// Same as CreateEx with no area of interest, so the geographic transformations are chosen
        /// for the full extent of both systems.
        /// </summary>
        public static ProjectionTransformation Create(SpatialReference inputSR, SpatialReference outputSR)
        {
            return CreateEx(inputSR, outputSR, null);
        }

        /// <summary>
        /// Uses the caller's chain of geographic transformations instead of looking one up. Both
        /// references must be SpatialReferenceImpl instances, or the casts throw
        /// InvalidCastException.
        /// </summary>
        public static ProjectionTransformation Create(SpatialReference inputSR, SpatialReference outputSR, CompositeGeographicTransformation geogTransforms)
        {
            return ProjectionTransformationImpl.CreateImpl((SpatialReferenceImpl)inputSR, (SpatialReferenceImpl)outputSR, geogTransforms);
        }

        /// <summary>
        /// With an envelope, the geographic transformations are looked up for that area; with
        /// null, for the whole of both systems.
        /// </summary>
        public static ProjectionTransformation CreateEx(SpatialReference inputSR, SpatialReference outputSR, Envelope areaOfInterest)
        {
            // The envelope starts empty so that a null area reaches CreateImpl as an empty
            // envelope. Only a real area overwrites it through QueryEnvelope.
            Envelope2D env = new Envelope2D();
            env.SetEmpty();
            if (areaOfInterest != null)
                areaOfInterest.QueryEnvelope(ref env);
            return ProjectionTransformationImpl.CreateImpl((SpatialReferenceImpl)inputSR, (SpatialReferenceImpl)outputSR, env);
        }

        public CompositeGeographicTransformation GetGeographicTransformations()
        {
            return m_geogTran;
        }

        public abstract SpatialReference GetInputSR();

        public abstract SpatialReference GetOutputSR();

        public abstract bool IsIdentity();

        public abstract ProjectionTransformation GetInverse();
    }

    /// <summary>
    /// A chain of geographic transformations applied one after another.
    /// </summary>
    public abstract class CompositeGeographicTransformation : CloneableObject
    {
        /// <summary>
        /// Returns an empty chain, ready for Add.
        /// </summary>
        public static CompositeGeographicTransformation Create()
        {
            return new CompositeGeographicTransformationImpl();
        }

        public abstract int Count();
        public abstract GeographicTransformation GetGeogTran(int index);
        public abstract void SetGeogTran(int index, GeographicTransformation tran);
        public abstract void Add(GeographicTransformation tran);
        public abstract void Clear();
        public abstract void Remove(int index);
        public abstract void CopyTo(CompositeGeographicTransformation dst);
        public abstract CompositeGeographicTransformation GetInverse();
    }

    /// <summary>
    /// A growable array.
    /// </summary>
    internal class DynamicArray<T>
    {
        /// <summary>
        /// Every operation goes to this list, so Get, Set and Remove with an index outside
        /// 0..Size()-1 throw ArgumentOutOfRangeException.
        /// </summary>
        List<T> m_items;

        public DynamicArray()
        {
            m_items = new List<T>();
        }

        public DynamicArray(int capacity)
        {
            m_items = new List<T>(capacity);
        }

        public int Size() { return m_items.Count; }
        public T Get(int index) { return m_items[index]; }
        public void Set(int index, T value) { m_items[index] = value; }
        public void Add(T value) { m_items.Add(value); }
        public void Clear() { m_items.Clear(); }
        public void Remove(int index) { m_items.RemoveAt(index); }

        /// <summary>
        /// Shrinking drops the tail, and growing pads with default(T). For example, resizing [a, b,
        /// c] to 5 gives [a, b, c, default, default], and resizing it to 1 gives [a].
        /// </summary>
        public void Resize(int size)
        {
            if (size < m_items.Count)
                m_items.RemoveRange(size, m_items.Count - size);
            while (m_items.Count < size)
                m_items.Add(default(T));
        }

        /// <summary>
        /// Reverses the order of count elements from index, taken in groups of stride.
        /// </summary>
        public void Reverse(int index, int count, int stride)
        {
            // Only whole groups move, so when count is not a multiple of stride the last count %
            // stride elements stay in place. For example, with index 0, count 6 and stride 2, [a b
            // c d e f] becomes [e f c d a b]: groups 0 and 2 swap, and the middle group stays.
            int groups = count / stride;
            for (int i = 0, j = groups - 1; i < j; i++, j--)
                for (int k = 0; k < stride; k++)
                {
                    T t = m_items[index + i * stride + k];
                    m_items[index + i * stride + k] = m_items[index + j * stride + k];
                    m_items[index + j * stride + k] = t;
                }
        }
    }

    /// <summary>
    /// A cache of at most the given number of entries; adding to a full cache drops the entry
    /// used least recently.
    /// </summary>
    internal class ObjectCacheTable<K, V>
    {
        /// <summary>
        /// The largest number of entries kept. Add evicts once the map already holds this many.
        /// </summary>
        readonly int m_capacity;
        /// <summary>
        /// Maps each key to its node in m_order, so lookup, move-to-front and removal take constant
        /// time.
        /// </summary>
        readonly Dictionary<K, LinkedListNode<KeyValuePair<K, V>>> m_map = new Dictionary<K, LinkedListNode<KeyValuePair<K, V>>>();
        /// <summary>
        /// Holds the entries from most to least recently used. Last is the next one evicted.
        /// </summary>
        readonly LinkedList<KeyValuePair<K, V>> m_order = new LinkedList<KeyValuePair<K, V>>();

        public ObjectCacheTable(int capacity)
        {
            m_capacity = capacity;
        }

        /// <summary>
        /// Leaves the use order alone, unlike Get.
        /// </summary>
        public bool Contains(K key)
        {
            return m_map.ContainsKey(key);
        }

        /// <summary>
        /// A missing key returns default(V), which looks the same as a stored default. Use Contains
        /// to tell them apart. A hit moves the entry to the front.
        /// </summary>
        public V Get(K key)
        {
            LinkedListNode<KeyValuePair<K, V>> node;
            if (!m_map.TryGetValue(key, out node))
                return default(V);
            m_order.Remove(node);
            m_order.AddFirst(node);
            return node.Value.Value;
        }

        public void Add(K key, V value)
        {
            LinkedListNode<KeyValuePair<K, V>> node;
            // Re-adding a key first drops its old node, so the same key never appears twice and a
            // plain replacement doesn't evict another entry.
            if (m_map.TryGetValue(key, out node))
            {
                m_order.Remove(node);
                m_map.Remove(key);
            }
            // Evicts the tail, the entry used least recently. For example, with capacity 2: Add A,
            // Add B, Get A, then Add C evicts B.
            if (m_map.Count >= m_capacity && m_order.Last != null)
            {
                m_map.Remove(m_order.Last.Value.Key);
                m_order.RemoveLast();
            }
            m_map[key] = m_order.AddFirst(new KeyValuePair<K, V>(key, value));
        }
    }

    /// <summary>
    /// Holds a lock from construction until Dispose.
    /// </summary>
    internal struct ScopedAutoLock : IDisposable
    {
        /// <summary>
        /// Monitor.Exit must run on the thread that entered, so the using block must open and close
        /// on one thread.
        /// </summary>
        readonly object m_lock;

        public ScopedAutoLock(object lockObject)
        {
            m_lock = lockObject;
            System.Threading.Monitor.Enter(m_lock);
        }

        public void Dispose()
        {
            System.Threading.Monitor.Exit(m_lock);
        }
    }

    /// <summary>
    /// A pull tokenizer over one JSON text. Field names and string values report the index of
    /// their first character inside the quotes.
    /// </summary>
    public class JSONParser
    {
        /// <summary>
        /// START_ and END_ tokens mark container bounds. NONE means the text ran out at top level.
        /// </summary>
        public enum JSONToken
        {
            NONE,
            START_OBJECT,
            END_OBJECT,
            START_ARRAY,
            END_ARRAY,
            FIELD_NAME,
            VALUE_STRING,
            VALUE_NUMBER_INT,
            VALUE_NUMBER_FLOAT,
            VALUE_TRUE,
            VALUE_FALSE,
            VALUE_NULL
        }

        string m_json;
        int m_pos;
        JSONToken m_token;
        /// <summary>
        /// The position in m_json where the current token begins. For strings and field names it is
        /// one past the opening quote.
        /// </summary>
        int m_tokenStart;
        /// <summary>
        /// The raw text of the current number, literal, string or field name. It is null for
        /// brackets and at the end.
        /// </summary>
        string m_text;
        /// <summary>
        /// One entry per open container: true for an object, false for an array. Its top decides
        /// what follows a value.
        /// </summary>
        readonly Stack<bool> m_inObject = new Stack<bool>();
        /// <summary>
        /// Set when the next string inside an object must be a field name, which has to be followed
        /// by a colon.
        /// </summary>
        bool m_expectKey;

        public JSONParser()
        {
        }

        public JSONParser(string json)
        {
            ResetParser(json);
        }

        public void ResetParser(string json)
        {
            // A null text is treated as empty, so the first NextToken returns NONE.
            m_json = json ?? "";
            m_pos = 0;
            m_token = JSONToken.NONE;
            m_text = null;
            m_inObject.Clear();
            m_expectKey = false;
        }

        public string JSONString()
        {
            return m_json;
        }

        public JSONToken CurrentToken()
        {
            return m_token;
        }

        public int CurrentTokenStartIndex()
        {
            return m_tokenStart;
        }

        public string CurrentString()
        {
            return m_text;
        }

        public double CurrentValueAsDouble()
        {
            // Numbers parse with the invariant culture, so "1.5" always reads as 1.5 whatever the
            // thread's culture. A null value, which also covers the bare NaN literal, and the
            // string "NaN" both give double.NaN.
            if (m_token == JSONToken.VALUE_NUMBER_INT || m_token == JSONToken.VALUE_NUMBER_FLOAT)
                return double.Parse(m_text, NumberStyles.Float, CultureInfo.InvariantCulture);
            if (m_token == JSONToken.VALUE_NULL)
                return double.NaN;
            if (m_token == JSONToken.VALUE_STRING && m_text == "NaN")
                return double.NaN;
            throw Invalid();
        }

        public int CurrentInt32Value()
        {
            // Only tokens without '.', 'e' or 'E' count, and a value outside the int range makes
            // int.Parse throw OverflowException.
            if (m_token != JSONToken.VALUE_NUMBER_INT)
                throw Invalid();
            return int.Parse(m_text, NumberStyles.Integer, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// On an object or array start, moves to its matching end; on any other token does
        /// nothing.
        /// </summary>
        public void SkipChildren()
        {
            if (m_token != JSONToken.START_OBJECT && m_token != JSONToken.START_ARRAY)
                return;
            // Counts nesting from the current start token. Each nested start adds one and each end
            // subtracts one, so the loop stops on the end that matches. Any opener type matches
            // any closer type.
            int depth = 1;
            while (depth > 0)
            {
                JSONToken t = NextToken();
                if (t == JSONToken.START_OBJECT || t == JSONToken.START_ARRAY)
                    depth++;
                else if (t == JSONToken.END_OBJECT || t == JSONToken.END_ARRAY)
                    depth--;
                else if (t == JSONToken.NONE)
                    throw Invalid();
            }
        }

        /// <summary>
        /// Returns the exception instead of throwing it, so callers write "throw Invalid()". When
        /// the debug flag is set, a debug assertion fires first.
        /// </summary>
        static GeometryException Invalid()
        {
            if (GeometryException.m_assertOnException)
                System.Diagnostics.Debug.Assert(false);
            return new GeometryException(GeometryException.Reason.invalid_argument);
        }

        /// <summary>
        /// Reads the next token; NONE at the end of the text. The text ending inside an object or
        /// array is an error.
        /// </summary>
        public JSONToken NextToken()
        {
            // Skips at most one comma before the token, so commas are consumed rather than checked
            // against the element order.
            SkipSeparators();
            m_text = null;
            if (m_pos >= m_json.Length)
            {
                // Running out of text while a container is still open is an error, so NONE only
                // means a complete document.
                if (m_inObject.Count > 0)
                    throw Invalid();
                m_token = JSONToken.NONE;
                return m_token;
            }
            char c = m_json[m_pos];
            m_tokenStart = m_pos;
            switch (c)
            {
                case '{':
                    m_pos++;
                    m_inObject.Push(true);
                    // The first string inside an object must be a field name.
                    m_expectKey = true;
                    return m_token = JSONToken.START_OBJECT;
                case '}':
                    m_pos++;
                    Pop();
                    return m_token = JSONToken.END_OBJECT;
                case '[':
                    m_pos++;
                    m_inObject.Push(false);
                    m_expectKey = false;
                    return m_token = JSONToken.START_ARRAY;
                case ']':
                    m_pos++;
                    Pop();
                    return m_token = JSONToken.END_ARRAY;
                case '"':
                    {
                        // The start index points past the opening quote, matching the position of
                        // the first character of the string's content.
                        m_tokenStart = m_pos + 1;
                        m_text = ReadString();
                        // The same quoted string is a field name or a value depending on
                        // m_expectKey. Once a field name and its colon are read, the next string
                        // is the field's value.
                        bool isKey = m_expectKey;
                        if (isKey)
                        {
                            SkipWhite();
                            if (m_pos >= m_json.Length || m_json[m_pos] != ':')
                                throw Invalid();
                            m_pos++;
                            m_expectKey = false;
                            return m_token = JSONToken.FIELD_NAME;
                        }
                        AfterValue();
                        return m_token = JSONToken.VALUE_STRING;
                    }
            }
            if (c == '-' || char.IsDigit(c))
            {
                int start = m_pos;
                bool isFloat = false;
                m_pos++;
                // Takes the longest run of number-like characters, then validates the run as a
                // whole with double.TryParse. A '.', 'e' or 'E' marks it as a float, so "42" is
                // INT while "-12.5e3" and "1e3" are FLOAT.
                while (m_pos < m_json.Length && ("0123456789+-.eE".IndexOf(m_json[m_pos]) >= 0))
                {
                    if (".eE".IndexOf(m_json[m_pos]) >= 0)
                        isFloat = true;
                    m_pos++;
                }
                m_text = m_json.Substring(start, m_pos - start);
                double check;
                if (!double.TryParse(m_text, NumberStyles.Float, CultureInfo.InvariantCulture, out check))
                    throw Invalid();
                AfterValue();
                return m_token = isFloat ? JSONToken.VALUE_NUMBER_FLOAT : JSONToken.VALUE_NUMBER_INT;
            }
            // Literals are matched in this order by ordinal comparison at the cursor. A bare NaN
            // comes back as VALUE_NULL with text "NaN".
            foreach (KeyValuePair<string, JSONToken> literal in new[] { new KeyValuePair<string, JSONToken>("true", JSONToken.VALUE_TRUE), new KeyValuePair<string, JSONToken>("false", JSONToken.VALUE_FALSE), new KeyValuePair<string, JSONToken>("null", JSONToken.VALUE_NULL), new KeyValuePair<string, JSONToken>("NaN", JSONToken.VALUE_NULL) })
            {
                if (string.CompareOrdinal(m_json, m_pos, literal.Key, 0, literal.Key.Length) == 0)
                {
                    m_pos += literal.Key.Length;
                    m_text = literal.Key;
                    AfterValue();
                    return m_token = literal.Value;
                }
            }
            throw Invalid();
        }

        /// <summary>
        /// Closing a container with none open is an error. After the pop, AfterValue recomputes
        /// m_expectKey for the enclosing container.
        /// </summary>
        void Pop()
        {
            if (m_inObject.Count == 0)
                throw Invalid();
            m_inObject.Pop();
            AfterValue();
        }

        void AfterValue()
        {
            // After any value, the next string is a key only when the innermost open container is
            // an object. At top level the next string is a value.
            m_expectKey = m_inObject.Count > 0 && m_inObject.Peek();
        }

        void SkipWhite()
        {
            while (m_pos < m_json.Length && char.IsWhiteSpace(m_json[m_pos]))
                m_pos++;
        }

        void SkipSeparators()
        {
            SkipWhite();
            if (m_pos < m_json.Length && m_json[m_pos] == ',')
            {
                m_pos++;
                SkipWhite();
            }
        }

        /// <summary>
        /// Starts on the opening quote and leaves the cursor after the closing one. Text that ends
        /// before the closing quote, or mid-escape, is an error.
        /// </summary>
        string ReadString()
        {
            StringBuilder sb = new StringBuilder();
            m_pos++;
            while (true)
            {
                if (m_pos >= m_json.Length)
                    throw Invalid();
                char c = m_json[m_pos++];
                if (c == '"')
                    return sb.ToString();
                if (c != '\\')
                {
                    sb.Append(c);
                    continue;
                }
                if (m_pos >= m_json.Length)
                    throw Invalid();
                char e = m_json[m_pos++];
                switch (e)
                {
                    case 'n': sb.Append('\n'); break;
                    case 't': sb.Append('\t'); break;
                    case 'r': sb.Append('\r'); break;
                    case 'b': sb.Append('\b'); break;
                    case 'f': sb.Append('\f'); break;
                    // Reads exactly four hex digits as one UTF-16 code unit. Fewer than four
                    // characters left is an error, and non-hex digits make int.Parse throw
                    // FormatException.
                    case 'u':
                        if (m_pos + 4 > m_json.Length)
                            throw Invalid();
                        sb.Append((char)int.Parse(m_json.Substring(m_pos, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture));
                        m_pos += 4;
                        break;
                    // Any other escaped character is kept as itself, so \" , \\ and \/ give the
                    // quote, backslash and slash.
                    default: sb.Append(e); break;
                }
            }
        }
    }
}
