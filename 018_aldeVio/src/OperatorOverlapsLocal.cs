/*
 * Answers whether two geometries overlap. When m_bNewRel is set, the call goes to
 * RelationalOperations.Relate. Otherwise ExecuteImpl runs the quick test below and uses SG
 * IsOverlapping only when that test returns a negative value.
 */
namespace aldeVio
{
    using System.Collections.Concurrent;

    class OperatorOverlapsLocal : OperatorOverlaps
    {
        class OperatorOverlapsLocalImpl : OperatorSimpleRelationLocalImpl
        {
            protected override bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL)
            {
                return 0 != SgShapeApi.IsOverlapping(sgShape1, sgShape2);
            }
            internal override int TryNativeImplementation(Geometry inputGeom1, Geometry inputGeom2, double tolerance)
            {
                int geometryBits = OperatorInternalRelationUtils.QuickTest2D(inputGeom1, inputGeom2, tolerance, 32);
                // If one geometry is found to contain or lie within the other, they cannot
                // overlap, so this is a decided false. For example, a result of 2 returns 0.
                if ((geometryBits & (1 | 2)) != 0) // Contains or within
                {
                    return 0;
                }

                // Exactly 4 means the shapes were found disjoint, which is also a decided false.
                if (geometryBits == 4) // Disjoint
                    return 0;
                // If bit 32 was reported, 1 means overlap is confirmed. Otherwise -1 sends
                // ExecuteImpl to the SG test; this includes a quick-test result of 0.
                int codedBits = 1;
                if ((geometryBits & 32) == 0)
                    codedBits = -codedBits; // cannot resolve overlaps

                return codedBits;
            }
        }
        OperatorOverlapsLocalImpl m_impl = new OperatorOverlapsLocalImpl();
        internal OperatorOverlapsLocal(OperatorFactory engine)
            : base(engine)
        {
        }


        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (OperatorFactoryLocal.GetInstance().m_bNewRel)
            {
                return RelationalOperations.Relate(inputGeom1, inputGeom2, sr, RelationalOperations.Relation.Overlaps, progressTracker);
            }
            return m_impl.ExecuteImpl(inputGeom1, inputGeom2, sr, null, progressTracker);
        }
    }
}
