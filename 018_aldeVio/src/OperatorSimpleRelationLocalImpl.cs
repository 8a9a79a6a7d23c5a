namespace aldeVio
{
    using System.Diagnostics;
    using System.Collections.Concurrent;
    internal abstract class OperatorSimpleRelationLocalImpl // Relation factoring local implementation.
    {
        /// <summary>
        /// Performs a relation call on two SG shapes using the predefined SG relation methods.
        /// </summary>
        /// <param name="sgShape1">First SG shape to calculate.</param>
        /// <param name="sgShape2">Second SG shape to calculate</param>
        /// <param name="ansiSCL">SCL to use for SG</param>
        /// <returns>True if relation is success, false otherwise</returns>
        protected abstract bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL);

        /// <summary>
        /// This method provides a place for quick-test-like native implementation.
        /// </summary>
        /// <param name="inputGeom1">First input geom</param>
        /// <param name="inputGeom2">Second input geom</param>
        /// <param name="tolerance">Calculated tolerance</param>
        /// <returns>1 if the relation holds; 0 if it does not hold; a negative value
        /// if the native implementation cannot decide.</returns>
        internal virtual int TryNativeImplementation(Geometry inputGeom1, Geometry inputGeom2, double tolerance)
        {
            return -1;
        }
        /// <summary>
        /// Returns the relation result for two non-null geometries. The subclass's quick test is
        /// tried first, and the shape conversion and SG call run only when it returns a negative
        /// value. If either geometry is null, it throws invalid_argument.
        /// </summary>
        internal bool ExecuteImpl(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, string scl, ProgressTracker progressTracker)
        {
            if (inputGeom1 != null && inputGeom2 != null)
            {
                Envelope2D extent = InternalUtils.GetMergedExtent(inputGeom1, inputGeom2);
                // Tolerance comes from the merged extent of both inputs, so both geometries are
                // tested against one shared tolerance.
                double tolerance = InternalUtils.CalculateToleranceFromGeometry(sr, extent, false);

                int relationBits = TryNativeImplementation(inputGeom1, inputGeom2, tolerance);
                // Any negative value means the quick test could not decide, so the full SG
                // relation is needed. Both 0 and 1 are treated as final answers.
                if (relationBits < 0)
                {
                    var converter = new SgGeometryConverter();
                    Envelope2D env = new Envelope2D();
                    inputGeom1.QueryLooseEnvelope(ref env);
                    // Both shapes are converted against one shared extent, the loose envelope of
                    // the first input merged with the second, so both share one coordinate frame.
                    Envelope2D extUnion = InternalUtils.GetMergedExtent(inputGeom2, env);
                    env = extUnion;
                    AutoSgShape sgShape1 = new AutoSgShape(converter.Convert(inputGeom1, sr, env, true));
                    AutoSgShape sgShape2 = new AutoSgShape(converter.Convert(inputGeom2, sr, extUnion, true));
                    int returnValue;
                    // SGRelation is the only call that depends on the subclass. The 1/0 round trip
                    // gives the same result as using the boolean directly.
                    returnValue = SGRelation(sgShape1, sgShape2, scl) ? 1 : 0;
                    return returnValue == 1 ? true : false;
                }
                else
                {
                    return relationBits == 1 ? true : false;
                }


            }

            // The assert fires only when assert-on-exception is switched on. The exception is
            // thrown either way.
            if (GeometryException.m_assertOnException)
            {
                Debug.Assert(false);
            }
            throw new GeometryException(GeometryException.Reason.invalid_argument);
        }


    }
}
