/*
 * Returns a new OperatorUnionCursor over the input geometries, spatial reference and tracker. This
 * class only constructs it.
 */
namespace aldeVio
{
    class OperatorUnionLocal : OperatorUnion
    {
        internal OperatorUnionLocal(OperatorFactory engine)
            : base(engine)
        {
        }



        public override GeometryCursor Execute(GeometryCursor inputGeometries1, SpatialReference sr, ProgressTracker progressTracker)
        {
            return new OperatorUnionCursor(inputGeometries1, sr, progressTracker);
        }
    }
}
