/*
 * Offsets geometries by a distance through OperatorOffsetCursor, which receives the spatial
 * reference, join type, bevel ratio, flatten error and tracker unchanged. The single-geometry
 * overload wraps its input in a SimpleGeometryCursor, calls the cursor overload and keeps only the
 * first result, so both overloads share one path.
 */
namespace aldeVio
{
    class OperatorOffsetLocal : OperatorOffset
    {
        public OperatorOffsetLocal(OperatorFactory engine) : base(engine)
        {
        }

        public override Geometry Execute(Geometry inputGeometry,
                                         SpatialReference sr,
                                         double distance,
                                         OperatorOffset.JoinType joins,
                                         double bevelRation,
                                         double flattenError,
                                         ProgressTracker progressTracker)
        {
            // The call goes through this.Execute, so an override of the cursor overload also
            // changes what the single-geometry overload returns.
            GeometryCursor operatorOffsetCursor = this.Execute(new SimpleGeometryCursor(inputGeometry), 
                                                               sr, 
                                                               distance, 
                                                               joins, 
                                                               bevelRation, 
                                                               flattenError, 
                                                               progressTracker);
            return operatorOffsetCursor.Next();
        }

        public override GeometryCursor Execute(GeometryCursor inputGeometries,
                                               SpatialReference sr,
                                               double distance,
                                               OperatorOffset.JoinType joins,
                                               double bevelRation,
                                               double flattenError,
                                               ProgressTracker progressTracker)
        {
            // The input cursor is not advanced here; it is handed to the new cursor as it is.
            return new OperatorOffsetCursor(inputGeometries, sr, distance, joins, bevelRation, flattenError, progressTracker);
        }
    }
}
