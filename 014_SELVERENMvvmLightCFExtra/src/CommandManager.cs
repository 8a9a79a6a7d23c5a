/*
 * Re-evaluates the CanExecute state of commands on attached forms from one background thread. Form
 * events and explicit InvalidateRequerySuggested calls add forms to a de-duplicated queue and
 * signal a ManualResetEvent. The thread then wakes, empties the queue under the lock, and calls
 * InvalidateCanExecuteStates on each form that is still attached, outside the lock. The thread
 * starts with the first AttachForm and is told to stop when the last form detaches.
 */
namespace SELVEREN.MvvmLight.CF.Extra {
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Threading;
	using System.Windows.Forms;

	using Common.Logging;
	using Binding;

	public static class CommandManager {

		private const int Running = 1;
		private const int Stopped = 0;
		private static readonly List<BindingForm> Forms = new List<BindingForm>();
		private static readonly object Lock = new object();
		private static readonly ManualResetEvent ManualReset = new ManualResetEvent(false);
		private static readonly List<BindingForm> Requeries = new List<BindingForm>();

		/// <summary>
		/// Holds Running or Stopped. It is read and written through Interlocked so the worker sees
		/// the change made by ShutDownRequeries.
		/// </summary>
		private static int _requeryEnabled;

		private static Thread _requeryThread;

		/// <summary>
		/// Queues every attached form whose Active is true, without waiting for a form event.
		/// </summary>
		public static void InvalidateRequerySuggested() {
			lock (Lock) {
				foreach (BindingForm form in Forms.Where(f => f.Active)) {
					RegisterFormForRequery(form);
				}
			}
		}

		internal static void AttachForm(BindingForm bindingForm) {
			if (bindingForm == null) {
				throw new ArgumentNullException("bindingForm");
			}
			lock (Lock) {
				// Starts the worker if none is running. Monitor locks are re-entrant, so its own
				// lock on Lock succeeds here.
				SpoolUpRequeries();
				Forms.Add(bindingForm);
			}
			HookUpForm(bindingForm);
			// Queues a first evaluation so the new form's commands get a state without waiting for
			// user input.
			RegisterFormForRequery(bindingForm);
		}

		internal static void DetachForm(BindingForm bindingForm) {
			if (bindingForm == null) {
				throw new ArgumentNullException("bindingForm");
			}
			UnhookForm(bindingForm);
			lock (Lock) {
				Forms.Remove(bindingForm);
				if (Forms.Count == 0) {
					// Stops the worker once no forms remain; a later AttachForm starts a fresh
					// thread.
					ShutDownRequeries();
				}
				if (Requeries.Contains(bindingForm)) {
					Requeries.Remove(bindingForm);
				}
			}
		}

		internal static void RegisterFormForRequery(BindingForm bindingForm) {
			if (bindingForm == null) {
				return;
			}
			lock (Lock) {
				if (!Requeries.Contains(bindingForm)) {
					Requeries.Add(bindingForm);
					ManualReset.Set();
				}
			}
		}

		private static void HandleRequeries() {
			// CompareExchange with the same value on both sides never changes the field, so it
			// serves as an atomic read.
			while (Interlocked.CompareExchange(ref _requeryEnabled, Running, Running) == Running) {
				// WaitOne returns true when signalled and false once 2000 ms pass with no signal.
				// In the quiet case every active form is queued, so states refresh periodically
				// even without events.
				bool timedOut = ManualReset.WaitOne(2000, false);
				if (!timedOut) {
					InvalidateRequerySuggested();
				}
				bool areRequeriesWaiting = true;
				// Keeps draining until the queue is seen empty, so forms queued while the previous
				// batch was processed are handled before waiting again.
				while (areRequeriesWaiting && Interlocked.CompareExchange(ref _requeryEnabled, Running, Running) == Running) {
					List<BindingForm> requeries = new List<BindingForm>();
					lock (Lock) {
						if (Requeries.Count == 0) {
							areRequeriesWaiting = false;
							// Reset happens only while holding Lock and seeing an empty queue.
							// RegisterFormForRequery adds and signals under the same lock, so its
							// signal cannot be lost between the check and the reset.
							ManualReset.Reset();
						} else {
							// Forms detached after being queued are filtered out. The copy lets
							// InvalidateCommands run without holding Lock.
							requeries.AddRange(Requeries.Where(requery => Forms.Contains(requery)));
							Requeries.Clear();
						}
					}
					foreach (BindingForm form in requeries) {
						InvalidateCommands(form);
					}
				}
			}
		}

		private static void HookUpForm(BindingForm bindingForm) {
			// KeyPreview makes the form receive KeyUp for keys pressed in its child controls, so
			// typing anywhere on the form queues a requery.
			bindingForm.KeyPreview = true;
			bindingForm.KeyUp += WhenKeyUpHappens;
			bindingForm.MouseUp += WhenMouseUpHappens;
			bindingForm.Activated += WhenFormIsActivated;
			bindingForm.Load += WhenFormIsLoaded;
			bindingForm.GotFocus += WhenFormGetsFocus;
			bindingForm.Validated += WhenFormIsValidated;
			bindingForm.Click += WhenFormIsClicked;

		}

		private static void InvalidateCommands(BindingForm bindingForm) {
			ErrorLogger.DebugFormatted("Invalidating {0} form.", bindingForm.Name);
			try {
				// Inactive forms are skipped. The catch covers a form disposed between being
				// queued and being invalidated.
				if (!bindingForm.Active) {
					return;
				}
				bindingForm.InvalidateCanExecuteStates();
			} catch (ObjectDisposedException) {}
		}

		private static void ShutDownRequeries() {
			if (_requeryThread != null) {
				Interlocked.Exchange(ref _requeryEnabled, Stopped);
				// Wakes the worker so it sees Stopped and leaves its loop instead of waiting out
				// the two-second timeout.
				ManualReset.Set();
				_requeryThread = null;
			}
		}

		private static void SpoolUpRequeries() {
			lock (Lock) {
				if (_requeryThread == null) {
					ManualReset.Reset();
					Interlocked.Exchange(ref _requeryEnabled, Running);
					// Runs as a background thread, so it does not keep the process alive, and at
					// below-normal priority.
					_requeryThread = new Thread(HandleRequeries)
												{
													IsBackground = true,
													Priority = ThreadPriority.BelowNormal,
													Name = "Command Manager Invalidation Thread"
												};
					_requeryThread.Start();
				}
			}
		}

		private static void UnhookForm(BindingForm bindingForm) {
			bindingForm.KeyUp -= WhenKeyUpHappens;
			bindingForm.MouseUp -= WhenMouseUpHappens;
			bindingForm.Activated -= WhenFormIsActivated;
			bindingForm.Load -= WhenFormIsLoaded;
			bindingForm.GotFocus -= WhenFormGetsFocus;
			bindingForm.Validated -= WhenFormIsValidated;
			bindingForm.Click -= WhenFormIsClicked;
		}

		private static void WhenFormGetsFocus(object sender, EventArgs e) {
			// All seven handlers do the same thing. A sender that is not a BindingForm becomes
			// null and is ignored by RegisterFormForRequery.
			RegisterFormForRequery(sender as BindingForm);
		}

		private static void WhenFormIsActivated(object sender, EventArgs e) {
			RegisterFormForRequery(sender as BindingForm);
		}

		private static void WhenFormIsClicked(object sender, EventArgs e) {
			RegisterFormForRequery(sender as BindingForm);
		}

		private static void WhenFormIsLoaded(object sender, EventArgs e) {
			RegisterFormForRequery(sender as BindingForm);
		}

		private static void WhenFormIsValidated(object sender, EventArgs e) {
			RegisterFormForRequery(sender as BindingForm);
		}

		private static void WhenKeyUpHappens(object sender, KeyEventArgs e) {
			RegisterFormForRequery(sender as BindingForm);
		}

		private static void WhenMouseUpHappens(object sender, MouseEventArgs e) {
			RegisterFormForRequery(sender as BindingForm);
		}
	}

}
