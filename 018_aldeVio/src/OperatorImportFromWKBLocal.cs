/*
 * Returns a new OperatorImportFromWKBCursor over the WKB buffers, passing the flags, type and
 * tracker unchanged. No parsing happens in this class itself.
 */
namespace aldeVio
{
    class OperatorImportFromWKBLocal : OperatorImportFromWKB
    {
        internal OperatorImportFromWKBLocal(OperatorFactory engine)
            : base(engine)
        {
        }

        public override GeometryCursor Execute(int importFlags, Geometry.GeometryType type, ByteBufferCursor wkbBuffers, ProgressTracker progressTracker)
        {
            return new OperatorImportFromWKBCursor(importFlags, type, wkbBuffers, progressTracker);
        }
    }
}
