using System;
using System.Collections.Generic;
using System.Linq;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    /// <summary>
    /// Keeps the undo and redo history of map edits. _edits holds executed edits and those waiting
    /// on the redo stack. _abandonedEdits holds redo edits dropped by a new edit, so they can still
    /// be committed later.
    /// </summary>
    public class EditStack
    {
        public bool CanRedo
        {
            get
            {
                return _redoStack.Count > 0;
            }
        }

        public bool CanUndo
        {
            get
            {
                return _undoStack.Count > 0;
            }
        }

        public bool HasUncommittedEdits
        {
            get
            {
                // check for edits in main stack and side stack. Because an edit could have been undone, or might have been 
                // moved over from the main stack to the extra stack when a new edit was done.
                return _edits.Any(e => !e.Committed) || _abandonedEdits.Any(e => !e.Committed);
            }
        }

        public void AddEdit(IEdit edit)
        {
            if (edit == null)
            {
                throw new ArgumentNullException("edit");
            }

            // The edit is executed before it is recorded, so an edit whose Execute throws is never
            // pushed.
            edit.Execute();

            _edits.Add(edit);

            _undoStack.Push(edit);

            // when a new edit is added, the abandoned (redo) stack must be cleared out.
            while (_redoStack.Count > 0)
            {
                // Discarded redo edits leave _edits but are kept for committing, which is why
                // HasUncommittedEdits also checks _abandonedEdits.
                IEdit loser = _redoStack.Pop();

                _edits.Remove(loser);
                _abandonedEdits.Add(loser);
            }
        }

        public void CancelEdits()
        {
            while (_undoStack.Count > 0)
            {
                IEdit edit = _undoStack.Pop();

                // Undo runs from newest to oldest, which reverses the edits in the order they were
                // applied.
                edit.Undo();

                // call commit so to free up any possible resources
                edit.Commit();
            }

            // have to commit redo edits, abandoned edits too. 
            while (_redoStack.Count > 0)
            {
                IEdit edit = _redoStack.Pop();
                if (!edit.Committed)
                {
                    edit.Commit();
                }
            }

            foreach (IEdit abandonedEdit in _abandonedEdits.Where(edit => !edit.Committed))
            {
                abandonedEdit.Commit();
            }

            _edits.Clear();
            _abandonedEdits.Clear();
            _undoStack.Clear();
            _redoStack.Clear();
        }

        /// <summary>
        /// This drops every edit without undoing or committing it.
        /// </summary>
        public void Clear()
        {
            _undoStack.Clear();
            _redoStack.Clear();
            _abandonedEdits.Clear();
            _edits.Clear();
        }

        /// <summary>
        /// The undo and redo stacks are left in place, so history survives a commit. The Committed
        /// check stops an edit from being committed twice.
        /// </summary>
        public void CommitEdits()
        {
            foreach (IEdit edit in _edits.Where(edit => !edit.Committed))
            {
                edit.Commit();
            }

            foreach (IEdit edit in _abandonedEdits.Where(edit => !edit.Committed))
            {
                edit.Commit();
            }

            _abandonedEdits.Clear();
        }

        public void RedoEdit()
        {
            if (_redoStack.Count <= 0)
            {
                return;
            }

            IEdit edit = _redoStack.Pop();

            // A redone edit stays in _edits, so it was never removed and needs no re-adding.
            edit.Execute();

            _undoStack.Push(edit);
        }

        public void UndoEdit()
        {
            if (_undoStack.Count <= 0)
            {
                return;
            }

            IEdit edit = _undoStack.Pop();

            // An undone edit stays in _edits until a new edit pushes it out of the redo stack.
            edit.Undo();

            _redoStack.Push(edit);
        }

        private readonly List<IEdit> _abandonedEdits = new List<IEdit>();
        private readonly List<IEdit> _edits = new List<IEdit>();

        private readonly Stack<IEdit> _redoStack = new Stack<IEdit>();
        private readonly Stack<IEdit> _undoStack = new Stack<IEdit>();
    }
}
