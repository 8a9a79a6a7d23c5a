/*
 * Finds label points by delegating to OperatorLabelPointCursor. The single-geometry overload wraps
 * its input in a SimpleGeometryCursor and returns the cursor's first result; the cursor overload
 * returns the new cursor without reading from it.
 */
namespace aldeVio {
    class OperatorLabelPointLocal : OperatorLabelPoint
    {
        public OperatorLabelPointLocal(OperatorFactory engine) : base(engine)
        { }

        public override Geometry Execute(Geometry geom, ProgressTracker progressTracker)
         {
             SimpleGeometryCursor simpleGeometryCursor = new SimpleGeometryCursor(geom);
             OperatorLabelPointCursor operatorLabelPointCursor = new OperatorLabelPointCursor(simpleGeometryCursor, progressTracker);
             return operatorLabelPointCursor.Next();
        }

        public override GeometryCursor Execute(GeometryCursor geoms, ProgressTracker progressTracker)
        {
            return new OperatorLabelPointCursor(geoms, progressTracker);
        }
    }
}
