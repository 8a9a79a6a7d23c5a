/*
 * Drives the map's EditStack with edits that log each of their four hooks, then compares the log
 * with the exact order expected. The execute and undo hooks log "show" and "hide"; the commit
 * hooks log "store" for an executed edit and "unstore" for an undone one. The tests show that a
 * new edit after an undo empties the redo side, that a commit touches only edits whose stored
 * state differs from their shown state, and that a cancel undoes the remaining edits newest first.
 */
using System.Collections.Generic;
using SELVEREN.Aspect.Desktop.ArcGIS.Editing;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// The map's undo/redo stack and the edits' commit rules, as the project map saves or cancels
    /// its edits.
    /// </summary>
    public class EditStackTests
    {
        private readonly List<string> _log = new List<string>();

        /// <summary>
        /// Each override appends one word and the edit's name to the shared log, so a test can
        /// check which hooks ran and in what order.
        /// </summary>
        private class RecordingEdit : Edit
        {
            private readonly string _name;
            private readonly List<string> _log;

            public RecordingEdit(string name, List<string> log)
            {
                _name = name;
                _log = log;
            }

            protected override void CommitExecuted() { _log.Add("store " + _name); }
            protected override void CommitUndone() { _log.Add("unstore " + _name); }
            protected override void ExecuteEdit() { _log.Add("show " + _name); }
            protected override void UndoEdit() { _log.Add("hide " + _name); }
        }

        private RecordingEdit NewEdit(string name)
        {
            return new RecordingEdit(name, _log);
        }

        [Fact]
        public void Save_stores_the_kept_edits_and_takes_out_the_abandoned_one()
        {
            var stack = new EditStack();
            var a = NewEdit("a");
            var b = NewEdit("b");
            var c = NewEdit("c");

            stack.AddEdit(a);
            stack.AddEdit(b);
            stack.UndoEdit();
            // A new edit after an undo drops the undone one from the redo stack.
            stack.AddEdit(c);
            Assert.False(stack.CanRedo);
            Assert.True(stack.HasUncommittedEdits);

            // The log is cleared so that the comparison below holds only what the commit itself
            // did.
            _log.Clear();
            stack.CommitEdits();

            Assert.Equal(new[] { "store a", "store c" }, _log);
            Assert.False(stack.HasUncommittedEdits);
            // b was never stored, so its undo needs no storage change.
            Assert.Equal(EditState.Undone, b.State);
        }

        [Fact]
        public void Redo_after_undo_shows_the_edit_again_and_save_stores_it_once()
        {
            var stack = new EditStack();
            var a = NewEdit("a");

            stack.AddEdit(a);
            stack.CommitEdits();
            stack.UndoEdit();
            stack.RedoEdit();
            Assert.True(a.Committed);

            stack.UndoEdit();
            Assert.False(a.Committed);
            stack.CommitEdits();
            stack.CommitEdits();

            // Trace: the add shows a, the commit stores it, then undo, redo and undo give hide,
            // show, hide with no storage call. The next commit unstores a, and the second commit
            // logs nothing because no edit is left uncommitted.
            Assert.Equal(new[] { "show a", "store a", "hide a", "show a", "hide a", "unstore a" }, _log);
        }

        [Fact]
        public void Cancel_undoes_from_newest_to_oldest_and_leaves_nothing_to_undo_or_redo()
        {
            var stack = new EditStack();
            stack.AddEdit(NewEdit("a"));
            stack.AddEdit(NewEdit("b"));
            stack.AddEdit(NewEdit("c"));
            stack.UndoEdit();
            // Cleared after the undo, so only the cancel's own calls are compared.
            _log.Clear();

            stack.CancelEdits();

            // c was already undone and never stored, so committing it changes nothing.
            Assert.Equal(new[] { "hide b", "hide a" }, _log);
            Assert.False(stack.CanUndo);
            Assert.False(stack.CanRedo);
            Assert.False(stack.HasUncommittedEdits);
        }
    }
}
