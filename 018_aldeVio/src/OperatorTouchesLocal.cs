/*
 * Answers whether two geometries touch. When m_bNewRel is set, the call goes to
 * RelationalOperations.Relate. Otherwise ExecuteImpl runs the quick test below and converts both
 * geometries to SG shapes for IsTouching only when that test returns a negative value.
 */
namespace aldeVio
{
    using System.Collections.Concurrent;

    class OperatorTouchesLocal : OperatorTouches
    {
        class OperatorTouchesLocalImpl : OperatorSimpleRelationLocalImpl
        {
            protected override bool SGRelation(SolriRo.SgShapeRecord sgShape1, SolriRo.SgShapeRecord sgShape2, string ansiSCL)
            {
                return 0 != SgShapeApi.IsTouching(sgShape1, sgShape2);
            }
            internal override int TryNativeImplementation(Geometry inputGeom1, Geometry inputGeom2, double tolerance)
            {
                // Passing 8 asks the quick test for the touch bit, and a result with bit 8 set is
                // a decided true.
                int geometryBits = OperatorInternalRelationUtils.QuickTest2D(inputGeom1, inputGeom2, tolerance, 8);
                if ((geometryBits & 8) == 8)
                    return 1;
                // A result of 0 keeps -1, which tells ExecuteImpl to fall back to SG. Other bits
                // without 8, for example 4, give ~(-1) = 0, a decided false.
                int codedBits = -1;
                if (geometryBits != 0)
                {
                    codedBits = ~codedBits;
                }

                return codedBits;
            }
        }
        OperatorTouchesLocalImpl m_impl = new OperatorTouchesLocalImpl();
        internal OperatorTouchesLocal(OperatorFactory engine)
            : base(engine)
        {
        }


        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            if (OperatorFactoryLocal.GetInstance().m_bNewRel)
            {
                return RelationalOperations.Relate(inputGeom1, inputGeom2, sr, RelationalOperations.Relation.Touches, progressTracker);
            }
            return m_impl.ExecuteImpl(inputGeom1, inputGeom2, sr, null, progressTracker);
        }
    }
}
