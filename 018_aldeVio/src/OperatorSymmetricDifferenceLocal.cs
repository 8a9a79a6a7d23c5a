/*
 * Returns a new OperatorSymmetricDifferenceCursor pairing the input geometries with the right-hand
 * geometry cursor under the given spatial reference. This class only constructs it.
 */
namespace aldeVio
{
    class OperatorSymmetricDifferenceLocal : OperatorSymmetricDifference
    {
        internal OperatorSymmetricDifferenceLocal(OperatorFactory engine)
            : base(engine)
        {
        }

        public override GeometryCursor Execute(GeometryCursor inputGeometries, GeometryCursor rightGeometry, SpatialReference sr, ProgressTracker progressTracker)
        {
            return new OperatorSymmetricDifferenceCursor(inputGeometries, rightGeometry, sr, progressTracker);
        }
    }
}
