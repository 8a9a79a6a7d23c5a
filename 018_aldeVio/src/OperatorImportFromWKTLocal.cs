/*
 * Imports WKT text. The single-string overload creates a new WKTParser on each call, resets it on
 * the text and passes it to OperatorImportFromWKTCursor.ImportFromWKT. The cursor overload returns
 * an OperatorImportFromWKTCursor over the strings.
 */
namespace aldeVio
{
    class OperatorImportFromWKTLocal : OperatorImportFromWKT
    {
        internal OperatorImportFromWKTLocal(OperatorFactory engine)
            : base(engine)
        {
        }

        public override Geometry Execute(int importFlags, Geometry.GeometryType type, string wktString, ProgressTracker progressTracker)
        {
            // A local parser per call means concurrent callers never share parser state.
            WKTParser m_parser = new WKTParser();
            m_parser.ResetParser(wktString);
            return OperatorImportFromWKTCursor.ImportFromWKT(importFlags, type, m_parser);
        }

        public override GeometryCursor Execute(int importFlags, Geometry.GeometryType type, StringCursor wktStrings, ProgressTracker progressTracker)
        {
            return new OperatorImportFromWKTCursor(importFlags, type, wktStrings, progressTracker);
        }

    }
}
