/*
 * Exercises the binding form layer under xUnit by pairing a small view model with a form that
 * binds two text boxes, a label, a list box and a button to it, then changing one side and
 * checking the other. Setting a form's ViewModel runs OnViewModelAttached, which registers every
 * binding. Tests that depend on command requery show the form, activate it by hand and pump the
 * message loop with PumpUntil before asserting. Each test builds its own view model and disposes
 * its form, so no state carries from one test to the next.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Threading;
using System.Windows.Forms;
using GalaSoft.MvvmLight.Command;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using SELVEREN.MvvmLight.CF.Extra.Binding.Providers;
using Xunit;

namespace SELVEREN.MvvmLight.CF.Extra.Tests
{
    /// <summary>
    /// View model whose setters raise a change notification on every assignment, even of an equal
    /// value, and whose IDataErrorInfo indexer supplies the text the tests expect to see in the
    /// form's AgeError.
    /// </summary>
    public class PersonViewModel : BindingFormViewModel, IDataErrorInfo
    {
        private int _age;
        /// <summary>
        /// Starts empty rather than null so that SaveCommand's Name.Length check can run, and so a
        /// fresh view model's save command cannot execute.
        /// </summary>
        private string _name = "";
        private bool _busy;
        private ICommand _saveCommand;
        private ICommand _selectCommand;

        public PersonViewModel()
        {
            Items = new BindingList<string>();
        }

        public int Age { get { return _age; } set { _age = value; RaisePropertyChanged("Age"); } }
        public string Name { get { return _name; } set { _name = value; RaisePropertyChanged("Name"); } }
        public bool Busy { get { return _busy; } set { _busy = value; RaisePropertyChanged("Busy"); } }
        public BindingList<string> Items { get; private set; }
        public int Saved { get; private set; }
        public string Selected { get; private set; }
        public bool CleanedUp { get; private set; }

        public ICommand SaveCommand
        {
            // Created on first read and cached afterwards; it can execute only while Name is
            // non-empty, so the button starts disabled and typing "Ann" enables it.
            get { return _saveCommand ?? (_saveCommand = new RelayCommand(() => Saved++, () => Name.Length > 0)); }
        }

        public ICommand SelectCommand
        {
            // The command parameter is the selected list item, which is stored in Selected.
            get { return _selectCommand ?? (_selectCommand = new RelayCommand<string>(item => Selected = item)); }
        }

        public string this[string columnName]
        {
            // Only the "Age" column is validated. 0 and 150 themselves pass, while 200, or the -1
            // that unparsable text becomes, yields the message; every other column returns null.
            get { return columnName == "Age" && (_age < 0 || _age > 150) ? "Age must lie between 0 and 150." : null; }
        }

        public string Error { get { return null; } }

        public override void Cleanup()
        {
            // The flag is set before the base cleanup runs, so a test can see that a replaced view
            // model was cleaned up.
            CleanedUp = true;
            base.Cleanup();
        }
    }

    /// <summary>
    /// The controls are public fields so tests can set text and read state directly; AgeError and
    /// AnnIsBusy hold what the binding callbacks last reported.
    /// </summary>
    public class PersonForm : BindingForm
    {
        public readonly TextBox AgeBox = new TextBox();
        public readonly TextBox NameBox = new TextBox();
        public readonly Button SaveButton = new Button();
        public readonly ListBox ItemList = new ListBox();
        public readonly Label BusyLabel = new Label();
        public string AgeError;
        public bool AnnIsBusy;

        public PersonForm()
        {
            Controls.AddRange(new Control[] { AgeBox, NameBox, SaveButton, ItemList, BusyLabel });
        }

        // Xvfb runs no window manager, so no window is ever activated: the test does its part.
        public void ActivateForTest()
        {
            OnActivated(EventArgs.Empty);
        }

        /// <summary>
        /// Registers every binding against the newly attached view model; each registration below
        /// is what one of the tests checks.
        /// </summary>
        protected override void OnViewModelAttached()
        {
            // A text box shows the int Age through a converter; text that is no number reads as -1.
            var converter = new FuncValueConverter<string, int>(
                value => value.ToString(),
                text => { int n; return int.TryParse(text, out n) ? n : -1; });
            // Two-way Age target: on each TextChanged the box text is parsed through the converter
            // and pushed, so "31" gives 31 and "abc" gives -1. Values from the view model are
            // written back as text, and validation errors go to AgeError.
            var ageTarget = new EventToPropertyBindingTarget<EventHandler, int>(
                action => (sender, e) => action(converter.ToSource(AgeBox.Text)),
                h => AgeBox.TextChanged += h, h => AgeBox.TextChanged -= h,
                () => converter.ToSource(AgeBox.Text), value => AgeBox.Text = converter.FromSource(value),
                error => AgeError = error, BindingMode.TwoWay);
            RegisterPropertyBinding(ageTarget, "Age");
            var name = RegisterPropertyBinding(new TextBoxPropertyBindingTarget(NameBox, BindingMode.TwoWay), "Name");
            // Runs the first action while Busy is true and the second otherwise. The tests expect
            // it to run on attach as well, so a view model created with Busy = true shows "Busy"
            // at once.
            var busy = RegisterPropertyBinding<bool>("Busy").WithTrigger(true, () => BusyLabel.Text = "Busy", () => BusyLabel.Text = "");
            // AnnIsBusy becomes true only while Name equals "Ann" and Busy is true at the same
            // time; losing either match sets it back to false.
            MultiPropertyTrigger.CreateTrigger(() => AnnIsBusy = true, () => AnnIsBusy = false,
                new TriggerMatch(name, "Ann"), new TriggerMatch(busy, true));

            // Each list change clears the list box and refills it from the whole list, so items
            // added both before and after attach appear.
            RegisterBindingList<string>("Items", e =>
            {
                ItemList.Items.Clear();
                foreach (string item in e.List)
                    ItemList.Items.Add(item);
            });

            // The button's Enabled state follows SaveCommand's CanExecute, and a click executes
            // the command.
            SaveButton.BindCommand(this, "SaveCommand");
            // The event args are ignored; the command parameter is the list box's SelectedItem
            // cast to string.
            RegisterCommandBinding(new EventToCommandBinding<EventHandler, EventArgs, string>(
                action => (sender, e) => action(e),
                h => ItemList.SelectedIndexChanged += h, h => ItemList.SelectedIndexChanged -= h,
                e => (string)ItemList.SelectedItem), "SelectCommand");
        }
    }

    public class BindingFormTests
    {
        /// <summary>
        /// Pumps the message loop every 20 ms until the condition holds or 10 seconds pass. On
        /// timeout it returns quietly, and the assert that follows reports the failure.
        /// </summary>
        private static void PumpUntil(Func<bool> condition)
        {
            var watch = Stopwatch.StartNew();
            while (!condition() && watch.ElapsedMilliseconds < 10000)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }

        [Fact]
        public void PropertyBinding_TwoWayThroughConverter()
        {
            var vm = new PersonViewModel { Age = 42 };
            using (var form = new PersonForm { ViewModel = vm })
            {
                Assert.Equal("42", form.AgeBox.Text);
                // Flows from view model to box, then from box back to view model through the
                // converter.
                vm.Age = 7;
                Assert.Equal("7", form.AgeBox.Text);
                form.AgeBox.Text = "31";
                Assert.Equal(31, vm.Age);
                form.NameBox.Text = "Ann";
                Assert.Equal("Ann", vm.Name);
            }
        }

        [Fact]
        public void Validation_BadValueReportsErrorUntilMended()
        {
            var vm = new PersonViewModel();
            using (var form = new PersonForm { ViewModel = vm })
            {
                Assert.Null(form.AgeError);
                // "200" parses but lies out of range, so the indexer's message reaches AgeError;
                // "abc" then becomes -1, which is also out of range.
                form.AgeBox.Text = "200";
                Assert.Equal("Age must lie between 0 and 150.", form.AgeError);
                form.AgeBox.Text = "abc";
                Assert.Equal(-1, vm.Age);
                Assert.NotNull(form.AgeError);
                form.AgeBox.Text = "30";
                Assert.Null(form.AgeError);
            }
        }

        [Fact]
        public void CommandBinding_CanExecuteEnablesButtonAndClickExecutes()
        {
            var vm = new PersonViewModel();
            using (var form = new PersonForm { ViewModel = vm })
            {
                form.Show();
                form.ActivateForTest();
                // Requery needs an active form, so wait until activation has arrived and the empty
                // Name has disabled the button.
                PumpUntil(() => form.Active && !form.SaveButton.Enabled);
                Assert.False(form.SaveButton.Enabled);

                // A changed binding asks the command manager to requery the form.
                form.NameBox.Text = "Ann";
                PumpUntil(() => form.SaveButton.Enabled);
                Assert.True(form.SaveButton.Enabled);

                form.SaveButton.PerformClick();
                Assert.Equal(1, vm.Saved);
            }
        }

        [Fact]
        public void EventToCommand_ListSelectionPassesItemAsParameter()
        {
            var vm = new PersonViewModel();
            vm.Items.Add("a");
            using (var form = new PersonForm { ViewModel = vm })
            {
                vm.Items.Add("b");
                Assert.Equal(2, form.ItemList.Items.Count);
                form.ItemList.SelectedIndex = 1;
                Assert.Equal("b", vm.Selected);
            }
        }

        [Fact]
        public void Triggers_RunOnAttachAndOnEachChange()
        {
            var vm = new PersonViewModel { Busy = true };
            using (var form = new PersonForm { ViewModel = vm })
            {
                Assert.Equal("Busy", form.BusyLabel.Text);
                Assert.False(form.AnnIsBusy);
                vm.Name = "Ann";
                Assert.True(form.AnnIsBusy);
                vm.Busy = false;
                Assert.Equal("", form.BusyLabel.Text);
                Assert.False(form.AnnIsBusy);
            }
        }

        [Fact]
        public void CommandTriggers_CannotExecuteFiresOnFalseAndWorkerRequeryRunsOnUiThread()
        {
            var vm = new PersonViewModel();
            using (var form = new PersonForm { ViewModel = vm })
            {
                form.Show();
                form.ActivateForTest();
                // A second binding on the same button, made so that triggers can be attached to
                // it.
                var binding = form.SaveButton.BindCommand(form, "SaveCommand");
                int cannotExecuteRuns = 0;
                binding.WithCannotExecuteTrigger(() => cannotExecuteRuns++);
                // The cannot-execute trigger has already run once, because Name is still empty.
                Assert.Equal(1, cannotExecuteRuns);

                var triggerThreads = new List<int>();
                binding.WithCanExecuteTrigger(() => triggerThreads.Add(Thread.CurrentThread.ManagedThreadId));
                vm.Name = "Ann";
                PumpUntil(() => form.SaveButton.Enabled);
                // Drops the runs caused by the Name change, so only runs raised from the worker
                // are counted.
                triggerThreads.Clear();

                // A requery raised on a worker thread reaches the triggers on the form's thread.
                var worker = new Thread(() => ((RelayCommand)vm.SaveCommand).RaiseCanExecuteChanged());
                worker.Start();
                worker.Join();
                PumpUntil(() => triggerThreads.Count > 0);
                Assert.NotEmpty(triggerThreads);
                // Every trigger run must report the id of the test thread, which is the thread
                // that created the form.
                Assert.All(triggerThreads, id => Assert.Equal(Thread.CurrentThread.ManagedThreadId, id));
            }
        }

        [Fact]
        public void ViewModel_ReplacedDetachesOldAndCloseCommandClosesForm()
        {
            var first = new PersonViewModel { Age = 1 };
            var second = new PersonViewModel { Age = 2 };
            using (var form = new PersonForm { ViewModel = first })
            {
                // Replacing the view model cleans up the first one and clears its ParentForm. It
                // is also unhooked, so a later change to it leaves the box at "2".
                form.ViewModel = second;
                Assert.True(first.CleanedUp);
                Assert.Null(first.ParentForm);
                first.Age = 5;
                Assert.Equal("2", form.AgeBox.Text);

                form.Show();
                // CloseCommand is expected to set DialogResult to OK and hide the form.
                second.CloseCommand.Execute(null);
                Assert.Equal(DialogResult.OK, form.DialogResult);
                Assert.False(form.Visible);
            }
        }
    }
}
