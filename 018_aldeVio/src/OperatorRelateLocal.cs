/*
 * Evaluates an arbitrary relation described by an SCL string. Execute rejects a null string and
 * passes everything to ExecuteImpl. With no quick-test override, the base TryNativeImplementation
 * returns -1, so every call converts both geometries to SG shapes and asks SgShapeApi.Relation.
 */
namespace aldeVio
{
    class OperatorRelateLocal : OperatorRelate
    {
        class OperatorRelateLocalImpl : OperatorSimpleRelationLocalImpl
        {

            protected override bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL)
            {
                int returnValue = 0;
                // The nonzero-or-zero answer arrives through returnValue, while result carries the
                // call's own status.
                int result = SgShapeApi.Relation(sgShape1, sgShape2, 1, ansiSCL, ref returnValue);
                if (result != 0)
                {
                    // A failing status is reported through Module.EsriError before returnValue is
                    // read.
                    Module.EsriError(1);
                }

                return returnValue == 0 ? false : true;
            }
        }
        OperatorRelateLocalImpl m_impl = new OperatorRelateLocalImpl();
        internal OperatorRelateLocal(OperatorFactory engine)
            : base(engine)
        {
        }

        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, string scl, ProgressTracker progressTracker)
        {
            // The SCL defines the relation being tested, so it is checked here; a null string
            // throws invalid_argument.
            if (scl == null)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            return m_impl.ExecuteImpl(inputGeom1, inputGeom2, sr, scl, progressTracker);

        }
    }
}
