/*
 * Decides "intersects" as the negation of "disjoint". The constructor fetches the factory's
 * Disjoint operator once, and each Execute returns the opposite of that operator's answer for the
 * same arguments.
 */
namespace aldeVio
{
    class OperatorIntersectsLocal : OperatorIntersects
    {
        OperatorDisjoint m_disjoint;

        internal OperatorIntersectsLocal(OperatorFactory engine)
            : base(engine)
        {
            // The cast assumes the factory returns an OperatorDisjoint for the Disjoint type.
            m_disjoint = (OperatorDisjoint)engine.GetOperator(Operator.OperatorType.Disjoint);
        }

        public override bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            return !m_disjoint.Execute(inputGeom1, inputGeom2, sr, progressTracker);
        }
    }
}
