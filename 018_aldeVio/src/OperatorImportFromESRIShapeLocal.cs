/*
 * Returns a new OperatorImportFromESRIShapeCursor over the given shape buffers, passing the flags,
 * type and tracker through unchanged. This class only constructs that cursor.
 */
namespace aldeVio
{
    class OperatorImportFromESRIShapeLocal : OperatorImportFromESRIShape
    {
        internal OperatorImportFromESRIShapeLocal(OperatorFactory engine)
            : base(engine)
        {
        }


        public override GeometryCursor Execute(int importFlags, Geometry.GeometryType type, ByteBufferCursor shapeBuffers, ProgressTracker progressTracker)
        {
            return new OperatorImportFromESRIShapeCursor(importFlags, type, shapeBuffers, progressTracker);
        }

    }
}
