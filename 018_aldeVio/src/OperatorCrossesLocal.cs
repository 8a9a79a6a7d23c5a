/*
 * Answers whether two geometries cross. When the factory's m_bNewRel flag is set, the call goes to
 * RelationalOperations.Relate with the Crosses relation. Otherwise ExecuteImpl tries the quick
 * test below and converts both geometries to SG shapes for IsCrossing only when that test cannot
 * decide.
 */
namespace aldeVio
{
    using System.Collections.Concurrent;

    class OperatorCrossesLocal : OperatorCrosses
    {
        class OperatorCrossesLocalImpl : OperatorSimpleRelationLocalImpl
        {
            protected override bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL)
            {
                return 0 != SgShapeApi.IsCrossing(sgShape1, sgShape2);
            }
            internal override int TryNativeImplementation(Geometry inputGeom1, Geometry inputGeom2, double tolerance)
            {
                // The last argument, 16, asks the quick test for the crossing bit, and a result
                // with bit 16 set is a decided true.
                int geometryBits = OperatorInternalRelationUtils.QuickTest2D(inputGeom1, inputGeom2, tolerance, 16);
                if ((geometryBits & 16) == 16)
                    return 1;
                // If the quick test reported nothing (0), -1 asks ExecuteImpl for the SG fallback.
                // If it reported other bits without 16, ~(-1) = 0 is returned as a decided false.
                int codedBits = -1;
                if (geometryBits != 0)
                {
                    codedBits = ~codedBits;
                }

                return codedBits;
            }
        }
        OperatorCrossesLocalImpl m_impl = new OperatorCrossesLocalImpl();
        internal OperatorCrossesLocal(OperatorFactory engine)
            : base(engine)
        {
        }


        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (OperatorFactoryLocal.GetInstance().m_bNewRel)
            {
                return RelationalOperations.Relate(inputGeom1, inputGeom2, sr, RelationalOperations.Relation.Crosses, progressTracker);
            }
            return m_impl.ExecuteImpl(inputGeom1, inputGeom2, sr, null, progressTracker);
        }
    }
}
