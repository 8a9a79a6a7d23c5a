// Stand-in for the RAPI device access library (System.Devices): keys and values of the simulated
// handheld's registry file, <key name=".."> elements holding <value name=".." kind="..">.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Win32;

namespace System.Devices
{
    internal static class RegistryXml
    {
        internal static XElement Find(XElement parent, IEnumerable<string> path, bool create)
        {
            XElement current = parent;
            foreach (var name in path)
            {
                XElement child = current.Elements("key").FirstOrDefault(k => string.Equals((string)k.Attribute("name"), name, StringComparison.OrdinalIgnoreCase));
                if (child == null)
                {
                    if (!create)
                        return null;
                    child = new XElement("key", new XAttribute("name", name));
                    current.Add(child);
                }
                current = child;
            }
            return current;
        }

        internal static XElement FindValue(XElement key, string name)
        {
            return key.Elements("value").FirstOrDefault(v => string.Equals((string)v.Attribute("name"), name ?? string.Empty, StringComparison.OrdinalIgnoreCase));
        }

        internal static object GetValue(XElement key, string name, object defaultValue)
        {
            XElement value = FindValue(key, name);
            if (value == null)
                return defaultValue;
            switch (GetKind(value))
            {
                case RegistryValueKind.DWord:
                    return int.Parse(value.Value, CultureInfo.InvariantCulture);
                case RegistryValueKind.QWord:
                    return long.Parse(value.Value, CultureInfo.InvariantCulture);
                case RegistryValueKind.Binary:
                    return Convert.FromBase64String(value.Value);
                case RegistryValueKind.MultiString:
                    return value.Elements("s").Select(s => s.Value).ToArray();
                default:
                    return value.Value;
            }
        }

        internal static RegistryValueKind GetKind(XElement value)
        {
            return (RegistryValueKind)Enum.Parse(typeof(RegistryValueKind), (string)value.Attribute("kind"));
        }

        internal static void SetValue(XElement key, string name, object data, RegistryValueKind kind)
        {
            if (data == null)
                throw new ArgumentNullException("value");
            XElement value = FindValue(key, name);
            if (value == null)
            {
                value = new XElement("value", new XAttribute("name", name ?? string.Empty));
                key.Add(value);
            }
            value.RemoveNodes();
            value.SetAttributeValue("kind", kind);
            switch (kind)
            {
                case RegistryValueKind.DWord:
                    value.Value = Convert.ToInt32(data, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                    break;
                case RegistryValueKind.QWord:
                    value.Value = Convert.ToInt64(data, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
                    break;
                case RegistryValueKind.Binary:
                    value.Value = Convert.ToBase64String((byte[])data);
                    break;
                case RegistryValueKind.MultiString:
                    value.Add(((string[])data).Select(s => new XElement("s", s)));
                    break;
                default:
                    value.Value = Convert.ToString(data, CultureInfo.InvariantCulture);
                    break;
            }
        }

        internal static RegistryValueKind KindOf(object data)
        {
            if (data is int)
                return RegistryValueKind.DWord;
            // A long gets QWord here, whereas Microsoft.Win32.RegistryKey.SetValue without a kind
            // stores an Int64 as a string; int, byte[] and string[] map as they do there.
            if (data is long)
                return RegistryValueKind.QWord;
            if (data is byte[])
                return RegistryValueKind.Binary;
            if (data is string[])
                return RegistryValueKind.MultiString;
            return RegistryValueKind.String;
        }
    }
}
