/*
 * Base class for undoable edits that tracks whether an edit is currently executed or undone, and
 * whether that state has been committed. Execute and Undo ignore a repeated call in the same
 * state, and they set State before running the subclass hook. Commit runs the matching commit hook
 * only when the current state differs from the last committed one, then records it.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
	public abstract class Edit : IEdit
	{
		#region IEdit Impl

		public virtual void Commit()
		{
			if (State == EditState.Executed &&
			    CommitState != EditCommitState.ExecuteCommitted)
			{
				CommitExecuted();
				CommitState = EditCommitState.ExecuteCommitted;
			}

			if (State == EditState.Undone &&
			    CommitState != EditCommitState.UndoCommitted)
			{
				CommitUndone();
				CommitState = EditCommitState.UndoCommitted;
			}
		}

		public virtual void Execute()
		{
			if (State == EditState.Executed)
			{
				return;
			}

			State = EditState.Executed;
			ExecuteEdit();
		}

		public virtual void Undo()
		{
			if (State == EditState.Undone)
			{
				return;
			}

			State = EditState.Undone;
			UndoEdit();
		}

		#endregion

		#region Properties

		public EditCommitState CommitState { get; private set; }

		/// <summary>
		/// False exactly when the current State has not been matched by a Commit yet.
		/// </summary>
		public bool Committed
		{
			get
			{
				if (State == EditState.Executed &&
				    CommitState != EditCommitState.ExecuteCommitted)
				{
					return false;
				}

				if (State == EditState.Undone &&
				    CommitState != EditCommitState.UndoCommitted)
				{
					return false;
				}

				return true;
			}
		}

		public EditState State { get; private set; }

		#endregion

		#region Methods

		protected abstract void CommitExecuted();
		protected abstract void CommitUndone();
		protected abstract void ExecuteEdit();
		protected abstract void UndoEdit();

		#endregion

		#region Constructor(s)

		public Edit()
		{
			// A new edit counts as having a committed undo, so an edit that is executed and then
			// undone before any Commit reports Committed, and Commit calls no hook for it.
			CommitState = EditCommitState.UndoCommitted;
		}

		#endregion
	}
}
