/*
 * Groups several edits so they can be executed, committed or undone as a single edit. Each
 * operation forwards to the child edits in list order. An exception from one child stops the loop,
 * so the children after it are not reached.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    public class MultiEdit : IEdit
    {
        private readonly List<IEdit> _edits;

        /// <summary>
        /// Constructor used when an array of edits is passed.
        /// </summary>
        /// <param name="edits"></param>
        public MultiEdit(params IEdit[] edits)
        {
            if (edits == null)
            {
                throw new ArgumentNullException("edits");
            }

            // Copies the array, so later changes to the caller's array do not alter this edit's
            // contents.
            this._edits = new List<IEdit>(edits);
        }

        /// <summary>
        /// Constructor used when list of edits is set.
        /// </summary>
        /// <param name="edits"></param>
        public MultiEdit(IList<IEdit> edits)
        {
            if (edits == null)
            {
                throw new ArgumentNullException("edits");
            }

            this._edits = new List<IEdit>(edits);
        }

        #region IEdit Members

        public bool Committed
        {
            get
            {
                // All returns true for an empty list, so a MultiEdit built with no edits reports
                // itself as committed.
                return this._edits.All(e => e.Committed);
            }
        }

        public void Commit()
        {
            foreach (var edit in this._edits)
            {
                edit.Commit();
            }
        }

        public void Execute()
        {
            foreach (var edit in this._edits)
            {
                edit.Execute();
            }
        }

        public void Undo()
        {
            // Walks the edits in the same order that Execute uses.
            foreach (var edit in this._edits)
            {
                edit.Undo();
            }
        }
        #endregion
    }
}
