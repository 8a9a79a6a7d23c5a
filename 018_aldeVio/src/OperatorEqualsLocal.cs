/*
 * Answers whether two geometries are equal. When m_bNewRel is set, the call goes to
 * RelationalOperations.Relate. Otherwise ExecuteImpl asks the quick test for both the contains and
 * within bits, and compares SG shapes with IsEqual only when that test leaves the answer open.
 */
namespace aldeVio
{
    using System.Collections.Concurrent;


    class OperatorEqualsLocal : OperatorEquals
    {
        class OperatorEqualsLocalImpl : OperatorSimpleRelationLocalImpl
        {

            protected override bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL)
            {
                return 0 != SgShapeApi.IsEqual(sgShape1, sgShape2);
            }

            internal override int TryNativeImplementation(Geometry inputGeom1, Geometry inputGeom2, double tolerance)
            {
                int geometryBits = OperatorInternalRelationUtils.QuickTest2D(inputGeom1, inputGeom2, tolerance, 1 | 2);
                // Equality needs both bits at once. A result of 3 returns 1. A result of 1 or 2
                // alone falls through and becomes 0. A result of 0 stays -1, so the SG test
                // decides.
                if ((geometryBits & (1 | 2)) == (1 | 2))
                    return 1;
                int codedBits = -1;
                if (geometryBits != 0)
                {
                    codedBits = ~codedBits;
                }

                return codedBits;
            }
        }

        OperatorEqualsLocalImpl m_impl = new OperatorEqualsLocalImpl();
        internal OperatorEqualsLocal(OperatorFactory engine)
            : base(engine)
        {
        }


        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (OperatorFactoryLocal.GetInstance().m_bNewRel)
            {
                return RelationalOperations.Relate(inputGeom1, inputGeom2, sr, RelationalOperations.Relation.Equals, progressTracker);
            }
            return m_impl.ExecuteImpl(inputGeom1, inputGeom2, sr, null, progressTracker);
        }
    }
}
