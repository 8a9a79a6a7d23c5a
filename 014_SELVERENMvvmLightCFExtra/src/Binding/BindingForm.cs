using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.WindowsCE.Forms;
using GalaSoft.MvvmLight.Command;

namespace SELVEREN.MvvmLight.CF.Extra.Binding
{
    /// <summary>
    /// Form base that owns every binding registered against its view model, and detaches them all
    /// when the view model is replaced or the form is disposed.
    /// </summary>
    public class BindingForm : Form
    {
        //initialized in the constructor
        private readonly List<CommandBinding> _commandBindings;
        //initialized in the constructor
        private readonly List<IBinding> _bindings;
        //initialized in the constructor
        private readonly List<IDetachableBinding> _detachableBindings;
        //initialized in the constructor
        private readonly Dictionary<IBindingList, ListChangedEventHandler> _listBindings;
        private InputPanel _sip; //initialized in the InitializeComponent method
        private BindingFormViewModel _viewModel; //initialized in the FormViewModel property setter
        private IContainer components; //initialized in the InitializeComponent method
        /// <summary>
        /// Guards the view model reference and the binding lists against the cross-thread requery
        /// path in InvalidateCanExecuteStates.
        /// </summary>
        private readonly object _vmLock = new object();

        /// <summary>
        /// Initializes a new form and its bindings.
        /// </summary>
        protected BindingForm()
        {
            // Runs before the lists are created, so it must not touch any binding collection; it
            // only creates the input panel and container.
            InitializeComponent();

            _bindings = new List<IBinding>();
            _detachableBindings = new List<IDetachableBinding>();
            _commandBindings = new List<CommandBinding>();
            _listBindings = new Dictionary<IBindingList, ListChangedEventHandler>();
        }

        /// <summary>
        /// Returns true if the this form is active.
        /// </summary>
        public bool Active { get; private set; }

        /// <summary>
        /// Gets or sets the <see cref="BindingFormViewModel"/> that is attached to this 
        /// form for this form's bindings.
        /// </summary>
        public BindingFormViewModel ViewModel
        {
            get { return _viewModel; }
            // Setting a view model first tears down every binding tied to the previous one; null
            // throws instead of clearing.
            set { AttachViewModel(value); }
        }

        /// <summary>
        /// Binds a command binding to its property within form's view model. 
        /// Required by ClickCommands.
        /// </summary>
        /// <param name="form">The form where the binding exists.</param>
        /// <param name="commandBinding">
        /// The <see cref="CommandBinding"/> that is bound to a command in a view model.
        /// </param>
        /// <param name="property">The name of the view model command that is bound to this 
        /// binding.</param>
        public static void BindToForm(BindingForm form, CommandBinding commandBinding, string property)
        {
            if (form == null)
                throw new ArgumentNullException("form");

            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            if (string.IsNullOrEmpty(property))
                throw new ArgumentNullException("property");

            form.RegisterCommandBinding(commandBinding, property);
        }

        /// <summary>
        /// Binds a property binding to its property within form's <see cref="BindingFormViewModel"/>.
        /// </summary>
        /// <typeparam name="T">
        /// The type associated with the <see cref="IBinding{T}.Source"/>
        /// </typeparam>
        /// <param name="form">The form where the binding exists.</param>
        /// <param name="target">
        /// The <see cref="PropertyBindingTarget{T}"/> that
        /// the binding use to sync the desired target property and the
        /// <see cref="IBinding{T}.Source"/>.
        /// </param>
        /// <param name="property">The name of the view model property that is bound
        /// to this binding.</param>
        /// <returns>The <see cref="PropertyBinding{T}"/> instance corresponding to this call.</returns>
        public static PropertyBinding<T> BindToForm<T>(BindingForm form, PropertyBindingTarget<T> target, string property)
        {
            if (form == null)
                throw new ArgumentNullException("form");

            if (target == null)
                throw new ArgumentNullException("target");

            if (string.IsNullOrEmpty(property))
                throw new ArgumentNullException("property");

            return form.RegisterPropertyBinding(target, property);
        }

        /// <summary>
        /// Binds a property binding to its property within form's <see cref="BindingFormViewModel"/>.
        /// </summary>
        /// <typeparam name="T">
        /// The type associated with the <see cref="IBinding{T}.Source"/>
        /// </typeparam>
        /// <param name="form">The form where the binding exists.</param>
        /// <param name="target">
        /// The <see cref="PropertyBindingTarget{T}"/> that
        /// the binding use to sync the desired target property and the
        /// <see cref="IBinding{T}.Source"/>.
        /// </param>
        /// <param name="propertyOwner">The object that owns the property.</param>
        /// <param name="property">The name of the view model property that is bound
        /// to this binding.</param>
        /// <returns>The <see cref="PropertyBinding{T}"/> instance corresponding to this call.</returns>
        public static PropertyBinding<T> BindToForm<T>(BindingForm form, PropertyBindingTarget<T> target, 
            object propertyOwner, string property)
        {
            if (form == null)
                throw new ArgumentNullException("form");

            if (target == null)
                throw new ArgumentNullException("target");

            if (propertyOwner == null)
                throw new ArgumentNullException("propertyOwner");

            if (string.IsNullOrEmpty(property))
                throw new ArgumentNullException("property");

            return form.RegisterPropertyBinding(target, propertyOwner, property);
        }

        // The control extensions call BindToForm on the form itself.
        public void BindToForm(CommandBinding commandBinding, string property)
        {
            BindToForm(this, commandBinding, property);
        }

        public PropertyBinding<T> BindToForm<T>(PropertyBindingTarget<T> target, string property)
        {
            return BindToForm(this, target, property);
        }

        public PropertyBinding<T> BindToForm<T>(PropertyBindingTarget<T> target, object propertyOwner, string property)
        {
            return BindToForm(this, target, propertyOwner, property);
        }

        /// <summary>
        /// Returns a new <see cref="WaitCursor"/> for displaying the sheep/wait cursor.
        /// </summary>
        /// <returns>A new <see cref="WaitCursor"/> instance.</returns>
        public WaitCursor GetWaitCursor()
        {
            return new WaitCursor();
        }

        /// <summary>
        /// Disabling an already hidden panel is skipped so repeated calls do nothing.
        /// </summary>
        public void HideSip()
        {
            if (_sip.Enabled)
            {
                _sip.Enabled = false;
            }
        }

        /// <summary>
        /// Registers a <see cref="CommandBinding"/>.
        /// </summary>
        public void RegisterCommandBinding(CommandBinding commandBinding, string commandPropertyName)
        {
            if (_viewModel == null)
                throw new InvalidOperationException("A view model must be registered before registering property callbacks.");

            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            if (string.IsNullOrEmpty(commandPropertyName))
                throw new ArgumentNullException("commandPropertyName");

            ICommand command = GetCommandFromViewModelProperty(commandPropertyName);
            // An unknown property, a null value or a value that is not an ICommand is silently
            // skipped and nothing is registered.
            if (command == null) return;

            // The form is assigned before RegisterCommand, so the binding can reach its form as
            // soon as the command is attached.
            commandBinding.BindingForm = this;
            commandBinding.RegisterCommand(command);
            _commandBindings.Add(commandBinding);
        }

        /// <summary>
        /// Registers a typed <see cref="CommandBinding{T}"/>.
        /// </summary>
        public void RegisterCommandBinding<T>(CommandBinding<T> commandBinding, string commandPropertyName)
        {
            if (_viewModel == null)
                throw new InvalidOperationException("A view model must be registered before registering property callbacks.");

            if (commandBinding == null)
                throw new ArgumentNullException("commandBinding");

            if (string.IsNullOrEmpty(commandPropertyName))
                throw new ArgumentNullException("commandPropertyName");

            ICommand command = GetCommandFromViewModelProperty(commandPropertyName);
            if (command == null) return;

            commandBinding.BindingForm = this;
            commandBinding.RegisterCommand(command);
            _commandBindings.Add(commandBinding);
        }

        /// <summary>
        /// Registers a <see cref="PropertyBinding{T}"/> with the binding form.
        /// </summary>
        /// <typeparam name="T">The type of the property accociated with the supplied target.</typeparam>
        /// <param name="bindingTarget">The target of the property binding.</param>
        /// <param name="propertyName">The name of the view model property to bind the target with.</param>
        /// <returns>The property binding.</returns>
        public PropertyBinding<T> RegisterPropertyBinding<T>(PropertyBindingTarget<T> bindingTarget, string propertyName)
        {
            // Passes the current view model as owner, so calling this before a view model is set
            // throws ArgumentNullException for propertyOwner.
            return RegisterPropertyBinding(bindingTarget, _viewModel, propertyName);
        }

        /// <summary>
        /// Registers a <see cref="PropertyBinding{T}"/> with the binding form.
        /// </summary>
        /// <typeparam name="T">The type of the property accociated with the supplied target. </typeparam>
        /// <param name="bindingTarget">The target of the property binding.</param>
        /// <param name="propertyOwner">The object containing the property</param>
        /// <param name="propertyName">The name of the view model property to bind the target with.</param>
        /// <returns>The property binding.</returns>
        public PropertyBinding<T> RegisterPropertyBinding<T>(PropertyBindingTarget<T> bindingTarget, 
            object propertyOwner, string propertyName)
        {
            if (propertyOwner == null)
                throw new ArgumentNullException("propertyOwner");

            if (bindingTarget == null)
                throw new ArgumentNullException("bindingTarget");

            if (string.IsNullOrEmpty(propertyName))
                throw new ArgumentNullException("propertyName");

            bindingTarget.BindingForm = this;
            var result = new PropertyBinding<T>(propertyOwner, propertyName, bindingTarget);
            // Any change on the binding schedules a CanExecute requery for this form.
            result.BindingChanged += WhenBindingChanges;
            _bindings.Add(result);
            // The target is tracked apart from the binding so its control event handlers are also
            // removed on detach.
            _detachableBindings.Add(bindingTarget);

            return result;
        }

        /// <summary>
        /// Binding with no control target, used only for triggers and change notification; it is
        /// not added to the detachable list.
        /// </summary>
        public TargetlessPropertyBinding<T> RegisterPropertyBinding<T>(string propertyName)
        {
            if (string.IsNullOrEmpty(propertyName))
                throw new ArgumentNullException("propertyName");

            // Unlike the other overloads, this does not check for a null view model before passing
            // it on.
            var binding = new TargetlessPropertyBinding<T>(_viewModel, propertyName);
            binding.BindingChanged += this.WhenBindingChanges;
            _bindings.Add(binding);
            
            return binding;
        }

        public void ShowSip()
        {
            if (_sip.Enabled)
                return;

            this._sip.Enabled = true;
        }

        /// <summary>
        /// Validates all bindings within the form.
        /// </summary>
        public void ValidateBindings()
        {
            foreach (var binding in this._bindings)
            {
                binding.Validate();
            }
        }

        /// <summary>
        /// Called when CommandBindings should validate themselves (from CommandMananger).
        /// </summary>
        internal void InvalidateCanExecuteStates()
        {
            lock (_vmLock)
            {
                // A disposed form or a form with no view model ignores requery requests.
                if (IsDisposed || _viewModel == null)
                    return;

                // Requeries can come from other threads; the work is posted to the UI thread
                // because CanExecute updates touch controls.
                if (InvokeRequired)
                {
                    // BeginInvoke does not wait, so the lock is released before the posted call
                    // takes it again on the UI thread.
                    BeginInvoke(new Action(InternalInvalidateCanExecuteStates));
                    return;
                }

                InternalInvalidateCanExecuteStates();
            }
        }

        protected virtual void OnViewModelAttached() { }

        /// <summary>
        /// Cleans up any/all bindings.
        /// </summary>
        /// <param name="disposing">True to indicate we ended via Dispose(), 
        /// false when initiated by finalizer: will happen if you've disposed any managed
        /// objects this class may be referring to, every binding is handled by the framework
        /// via the BindingForm class, so you do not need to implement any special dispose
        /// code.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Bindings are detached before components are disposed, so control handlers are
                // removed while the controls still exist.
                this.DetachViewModel();
                CommandManager.DetachForm(this);

                if (components != null)
                    components.Dispose();
            }

            base.Dispose(disposing);
        }

        protected override void OnActivated(EventArgs e)
        {
            // Each activation attaches the form to CommandManager again; the form is detached only
            // in Dispose.
            CommandManager.AttachForm(this);
            this.Active = true;
            base.OnActivated(e);
        }

        protected override void OnDeactivate(EventArgs e)
        {
            this.Active = false;
            base.OnDeactivate(e);
        }

        /// <summary>
        /// Detachs the current view model from this form.
        /// </summary>
        protected void DetachViewModel()
        {
            lock (_vmLock)
            {
                // These null checks matter when Dispose runs on a partly built form, because the
                // lists are created after InitializeComponent.
                if (_bindings != null)
                {
                    foreach (var binding in _bindings)
                    {
                        binding.DetachBinding();
                        // Unsubscribing from the binding stops a late change from requerying a
                        // form that has no view model.
                        binding.BindingChanged -= this.WhenBindingChanges;
                    }

                    _bindings.Clear();
                }

                if (_detachableBindings != null)
                {
                    foreach (var detachableBinding in _detachableBindings)
                    {
                        detachableBinding.DetachBinding();
                    }

                    _detachableBindings.Clear();
                }

                if (_commandBindings != null)
                {
                    foreach (var commandBinding in _commandBindings)
                    {
                        commandBinding.DetachBinding();
                    }

                    _commandBindings.Clear();
                }

                if (_listBindings != null)
                {
                    
                    foreach (var pair in _listBindings)
                    {
                        // The handler stored at registration is removed, since the lambda cannot
                        // be recreated to unsubscribe.
                        pair.Key.ListChanged -= pair.Value;
                    }
                    
                    _listBindings.Clear();
                }

                //turn off cross references
                if (_viewModel != null)
                {
                    if (_viewModel.CleanupOnDetach)
                    {
                        // Cleanup runs only when the view model opts in, so a view model shared
                        // between forms can survive a detach.
                        _viewModel.Cleanup();
                    }

                    // The view model and the form refer to each other; both links are cleared so
                    // neither keeps the other alive.
                    _viewModel.ParentForm = null;
                    _viewModel = null;
                }
            }
        } 

        /// <summary>
        /// Expects the type of the instance of the list it represents. This is a workaround,
        /// but seems to be the most reliable way to force type inference to work for us.
        /// </summary>
        protected void RegisterBindingList<T>(string listPropertyName, Action<BindingListChangedEventArgs> changeHandler)
        {
            // The type argument must match the list's element type exactly; otherwise the cast
            // fails and nothing is registered.
            if (_viewModel == null)
                throw new InvalidOperationException("A view model must be registered before registering binding lists.");

            if (string.IsNullOrEmpty(listPropertyName))
                throw new ArgumentNullException("listPropertyName");

            var list = GetBindingListFromProperty<T>(listPropertyName);
            if (list != null)
            {
                ListChangedEventHandler handler = (sender, e) => changeHandler(new BindingListChangedEventArgs(list, e));
                list.ListChanged += handler;
                // Registering the same list twice throws, because a dictionary key cannot appear
                // twice.
                _listBindings.Add(list, handler);
                // A synthetic Reset is raised at once so the handler fills the UI from the list's
                // current contents.
                changeHandler(new BindingListChangedEventArgs(list, new ListChangedEventArgs(ListChangedType.Reset, 0)));
            }
        }

        /// <summary>
        /// Attachs a view model to this form.
        /// </summary>
        /// <param name="viewModel">
        /// The <see cref="BindingFormViewModel"/>
        /// </param>
        private void AttachViewModel(BindingFormViewModel viewModel)
        {
            if (viewModel == null)
                throw new ArgumentNullException("viewModel");

            // Detach runs outside the lock it takes itself; the new view model is then set under
            // the lock.
            DetachViewModel();

            lock (_vmLock)
            {
                _viewModel = viewModel;
                _viewModel.ParentForm = this;
            }

            // Runs after ParentForm is set, so overrides can register bindings and commands here.
            OnViewModelAttached();
        }

        private BindingList<T> GetBindingListFromProperty<T>(string propertyName)
        {
            // Public instance properties only, looked up by exact name on the runtime type of the
            // view model.
            PropertyInfo vmProperty = _viewModel.GetType().GetProperty(propertyName);
            if (vmProperty == null)
                return null;

            object vmPropertyValue = vmProperty.GetValue(_viewModel, null);
            if (vmPropertyValue == null)
                return null;

            var list = vmPropertyValue as BindingList<T>;
            if (list == null)
                return null;

            return list;
        }

        /// <summary>
        /// Gets a <see cref="ICommand"/> from the view model.
        /// </summary>
        /// <param name="commandName">The name of the view model's command.</param>
        /// <returns>A <see cref="ICommand"/>.</returns>
        private ICommand GetCommandFromViewModelProperty(string commandName)
        {
            PropertyInfo commandInfo = _viewModel.GetType().GetProperty(commandName);
            if (commandInfo == null)
                return null;

            object commandInstance = commandInfo.GetValue(_viewModel, null);
            if (commandInstance == null)
                return null;

            var command = commandInstance as ICommand;
            if (command == null)
                return null;

            return command;
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this._sip = new InputPanel(this.components);
            this.SuspendLayout();

            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
            this.ClientSize = new System.Drawing.Size(240, 294);
            this.Name = "BindingForm";
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Runs through and invalidates all CommandBindings.
        /// </summary>
        private void InternalInvalidateCanExecuteStates()
        {
            try
            {
                lock (_vmLock)
                {
                    // Null entries are skipped; ObjectDisposedException from controls of a
                    // disposed form is caught and ignored.
                    foreach (var cmdBinding in _commandBindings.Where(binding => binding != null))
                    {
                        cmdBinding.InvalidateCanExecute();
                    }
                }
            }
            catch (ObjectDisposedException)
            {
                //in the case where the form is disposed, this will
                //most certainly happen, and it can really be safely ignored
                //base on how our event handler for this was implemented
            }
        }

        /// <summary>
        /// Called by any binding when iut is changed, which looks like the only logical
        /// time a query should be performed.
        /// </summary>
        /// <param name="sender">The sending object.</param>
        /// <param name="e">The event args.</param>
        private void WhenBindingChanges(object sender, EventArgs e)
        {
            // Every binding change requests a requery, so frequent changes cause frequent
            // requeries.
            CommandManager.RegisterFormForRequery(this);
        }
    }
}
