/*
 * Copies a KML Style by serializing it to XML with SharpKml and parsing that XML back into a new
 * object.
 */
using SharpKml.Base;
using SharpKml.Dom;

namespace SELVEREN.Aspect.GdbExporterApp {
    public static class KmlExtensions {
        public static Style DeepClone(this Style style) {
            StyleSelector thisAsStyleSelector = style;
            Serializer serializer = new Serializer();
            serializer.Serialize(thisAsStyleSelector);

            Parser parser = new Parser();
            parser.ParseString(serializer.Xml, false);

            StyleSelector parserRootAsStyleSelector = (StyleSelector) parser.Root;
            // The cast with "as" gives null if the parsed root is a StyleSelector other than
            // Style.
            Style styleClone = parserRootAsStyleSelector as Style;

            return styleClone;
        }
    }
}
