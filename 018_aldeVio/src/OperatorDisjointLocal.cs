/*
 * Answers whether two geometries are disjoint. When m_bNewRel is set, the call goes to
 * RelationalOperations.Relate. Otherwise ExecuteImpl uses the quick test below and converts both
 * geometries to SG shapes for IsDisjoint only when that test returns a negative value.
 */
namespace aldeVio
{
    using System.Collections.Concurrent;
    class OperatorDisjointLocal : OperatorDisjoint
    {
        class OperatorDisjointLocalImpl : OperatorSimpleRelationLocalImpl
        {

            protected override bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL)
            {
                return 0 != SgShapeApi.IsDisjoint(sgShape1, sgShape2);
            }
            internal override int TryNativeImplementation(Geometry inputGeom1, Geometry inputGeom2, double tolerance)
            {
                int geometryBits = OperatorInternalRelationUtils.QuickTest2D(inputGeom1, inputGeom2, tolerance, 4);
                // This is an exact comparison, not a mask. Only a result of exactly 4 counts as
                // disjoint, so 4 combined with any other bit (say 5) goes on to the coding below
                // and yields 0, a decided false.
                if (geometryBits == 4)
                    return 1;
                // A quick-test result of 0 leaves -1, which means undecided and sends ExecuteImpl
                // to the SG path. Any other nonzero value becomes ~(-1) = 0.
                int codedBits = -1;
                if (geometryBits != 0)
                {
                    codedBits = ~codedBits;
                }

                return codedBits;
            }
        }
        OperatorDisjointLocalImpl m_impl = new OperatorDisjointLocalImpl();
        internal OperatorDisjointLocal(OperatorFactory engine)
            : base(engine)
        {
        }


        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (OperatorFactoryLocal.GetInstance().m_bNewRel)
            {
                return RelationalOperations.Relate(inputGeom1, inputGeom2, sr, RelationalOperations.Relation.Disjoint, progressTracker);
            }
            return m_impl.ExecuteImpl(inputGeom1, inputGeom2, sr, null, progressTracker);
        }
    }
}
