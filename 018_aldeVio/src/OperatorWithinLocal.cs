/*
 * Answers whether the first geometry lies within the second. When m_bNewRel is set, the call goes
 * to RelationalOperations.Relate. Otherwise ExecuteImpl runs the quick test below and converts
 * both geometries to SG shapes for IsWithin only when that test returns a negative value.
 */
namespace aldeVio
{
    using System.Collections.Concurrent;
    class OperatorWithinLocal : OperatorWithin
    {
        class OperatorWithinLocalImpl : OperatorSimpleRelationLocalImpl
        {

            protected override bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL)
            {
                // Arguments keep their order here, whereas the contains operator swaps them in the
                // same IsWithin call.
                return 0 != SgShapeApi.IsWithin(sgShape1, sgShape2);
            }
            internal override int TryNativeImplementation(Geometry inputGeom1, Geometry inputGeom2, double tolerance)
            {
                // Passing 2 asks the quick test for the within bit, and a result with bit 2 set is
                // a decided true.
                int geometryBits = OperatorInternalRelationUtils.QuickTest2D(inputGeom1, inputGeom2, tolerance, 2);
                if ((geometryBits & 2) == 2)
                    return 1;
                // A result of 0 keeps -1, which means undecided and triggers the SG path. Any
                // other bits without 2, for example 1, give ~(-1) = 0.
                int codedBits = -1;
                if (geometryBits != 0)
                {
                    codedBits = ~codedBits;
                }

                return codedBits;
            }
        }
        OperatorWithinLocalImpl m_impl = new OperatorWithinLocalImpl();
        internal OperatorWithinLocal(OperatorFactory engine)
            : base(engine)
        {
        }


        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (OperatorFactoryLocal.GetInstance().m_bNewRel)
            {
                return RelationalOperations.Relate(inputGeom1, inputGeom2, sr, RelationalOperations.Relation.Within, progressTracker);
            }
            return m_impl.ExecuteImpl(inputGeom1, inputGeom2, sr, null, progressTracker);
        }
    }
}
