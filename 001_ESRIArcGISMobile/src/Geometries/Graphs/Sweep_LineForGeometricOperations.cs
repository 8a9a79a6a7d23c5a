/*
 * Sweep-line events are ordered by x coordinate and, at equal x, by rank. Each event records an
 * edge group, a chain index into a MonotoneChains set and its x value. Insert and delete events
 * come in pairs: a delete event holds its insert event, and an insert event can store the index of
 * its delete event, which stays -1 until assigned. Sorting a list of these events with CompareTo
 * puts them in sweep order.
 */
using System;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Diagnostics.CodeAnalysis;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    /// <summary>
    /// Base for sweep-line events; its rank is set only by the subclass constructors, so each
    /// instance is either an insert or a delete event.
    /// </summary>
    internal abstract class SweepLineEvent : IComparable<SweepLineEvent>
    {
        #region private member variables

        private object m_edgeGroup;
        private double m_xValue;
        private SweepLineEventRanks m_rank;
        private MonotoneChains m_chains;
        private int m_chainIndex;

        #endregion

        protected SweepLineEvent(object edgeGroup, double x, MonotoneChains chains, int chainIndex, SweepLineEventRanks rank)
        {
            m_edgeGroup = edgeGroup;
            m_xValue = x;
            m_rank = rank;
            m_chains = chains;
            m_chainIndex = chainIndex;
        }

        #region public properties

        public object EdgeGroup
        {
            get { return m_edgeGroup; }
        }

        public MonotoneChains MonotoneChains
        {
            get { return m_chains; }
        }

        public int ChainIndex
        {
            get { return m_chainIndex; }
        }
        public double XValue
        {
            get { return m_xValue; }
        }

        #endregion

        #region public methods

        /// <summary>
        /// Orders by x, then by the numeric value of the rank enum, so events at the same x keep a
        /// fixed insert/delete order. Events with equal x and rank compare as 0, which makes a sort
        /// treat them as interchangeable.
        /// </summary>
        public int CompareTo(SweepLineEvent other)
        {
            if (other == null)
                throw new ArgumentNullException("other");
            if (m_xValue < other.XValue) return -1;
            if (m_xValue > other.XValue) return +1;
            if (m_rank < other.m_rank) return -1;
            if (m_rank > other.m_rank) return +1;
            
            return 0;
        }

        #endregion
    }

    /// <summary>
    /// Delete event that links back to the insert event opening the same chain, so a sweep can find
    /// the paired insert when a chain ends.
    /// </summary>
    internal class DeleteSweepLineEvent : SweepLineEvent
    {
        private InsertSweepLineEvent m_insertEvent;

        public DeleteSweepLineEvent(object edgeGroup, double x, MonotoneChains chains, int chainIndex, InsertSweepLineEvent insertEvent)
            : base(edgeGroup, x, chains, chainIndex, SweepLineEventRanks.Delete)
        {
            m_insertEvent = insertEvent;
        }

        public InsertSweepLineEvent InsertEvent
        {
            get { return m_insertEvent; }
        }

    }

    internal class InsertSweepLineEvent : SweepLineEvent
    {
        /// <summary>
        /// -1 means no delete event index has been assigned yet.
        /// </summary>
        private int m_deleteEventIndex = -1;

        public InsertSweepLineEvent(object edgeGroup, double x, MonotoneChains chains, int chainIndex)
            : base(edgeGroup, x, chains, chainIndex, SweepLineEventRanks.Insert)
        {

        }

        public int DeleteEventIndex
        {
            get { return m_deleteEventIndex; }
            set { m_deleteEventIndex = value; }
        }
    }
}
