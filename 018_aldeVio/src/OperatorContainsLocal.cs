/*
 * Answers whether the first geometry contains the second. When the factory's m_bNewRel flag is
 * set, Execute hands the question to RelationalOperations.Relate. Otherwise it goes to the shared
 * ExecuteImpl, which runs the nested class's quick test first and only builds SG shapes and calls
 * SGRelation when that test returns a negative value.
 */
namespace aldeVio
{
    using System.Collections.Concurrent;

    class OperatorContainsLocal : OperatorContains
    {
        class OperatorContainsLocalImpl : OperatorSimpleRelationLocalImpl
        {

            protected override bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL)
            {
                // Containment is tested as "within" with the shapes swapped, because the first
                // contains the second exactly when the second is within the first.
                return 0 != SgShapeApi.IsWithin(sgShape2, sgShape1);
            }
            internal override int TryNativeImplementation(Geometry inputGeom1, Geometry inputGeom2, double tolerance)
            {
                int geometryBits = OperatorInternalRelationUtils.QuickTest2D(inputGeom1, inputGeom2, tolerance, 1);
                // If geometryBits == 1, --> it contains.
                if ((geometryBits & 1) == 1)
                    return 1;
                // Coding for ExecuteImpl: a quick-test result of 0 keeps -1, which makes it fall
                // back to the SG test. Any other result without bit 1, for example 4, becomes
                // ~(-1) = 0, a decided false.
                int codedBits = -1;
                if (geometryBits != 0)
                {
                    codedBits = ~codedBits;
                }

                return codedBits;
            }
        }
        OperatorContainsLocalImpl m_impl = new OperatorContainsLocalImpl();
        internal OperatorContainsLocal(OperatorFactory engine)
            : base(engine)
        {
        }


        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (OperatorFactoryLocal.GetInstance().m_bNewRel)
            {
                return RelationalOperations.Relate(inputGeom1, inputGeom2, sr, RelationalOperations.Relation.Contains, progressTracker);
            }
            return m_impl.ExecuteImpl(inputGeom1, inputGeom2, sr, null, progressTracker);
        }
    }
}
