using C1.CodeGeneration;
using C1.Util.Licensing;
using C1.WPF.Core;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace C1.WPF.Accordion
{
    /// <summary>
    /// Specifies the directions in which an expanded C1Expander may expand.
    /// </summary>
    public enum ExpandDirection
    {
        /// <summary>
        /// Expands down
        /// </summary>
        Down,
        /// <summary>
        /// Expands up
        /// </summary>
        Up,
        /// <summary>
        /// Expands left
        /// </summary>
        Left,
        /// <summary>
        /// Expands right
        /// </summary>
        Right
    }

    /// <summary>
    /// Specifies the alignment of the expand icon.
    /// </summary>
    public enum ExpanderIconAlignment
    {
        /// <summary>
        /// Aligns expand icon to the left.
        /// </summary>
        Left,
        /// <summary>
        /// Aligns expand icon to the right.
        /// </summary>
        Right
    }

    /// <summary>
    /// Specifies how C1Expander interacts with the user.
    /// </summary>
    public enum ExpandMode
    {
        /// <summary>
        /// The user cannot collapse the only expanded <see cref="C1Expander"/>.
        /// </summary>
        One,
        /// <summary>
        /// The user can collapse the only expanded <see cref="C1Expander"/>.
        /// </summary>
        Any,
        /// <summary>
        /// The user can expand and collapse any number of <see cref="C1Expander"/>s.
        /// </summary>
        Collapsible
    }

    /// <summary>
    /// Represents a resizable control that contains a header and other items.
    /// </summary>
    [C1ControlAttribute(GenerateCommonApi = true)]
    [C1TemplatePart(Name = "ExpandButton", Type = typeof(ExpanderButton))]
    [C1VisualState(Condition = "ExpandIconAlignment == ExpanderIconAlignment.Left", GroupName = "IconAlignment", Name = "IconLeft")]
    [C1VisualState(GroupName = "IconAlignment", Name = "IconRight")]
    [C1VisualState(Condition = "IsExpanded", GroupName = "Expansion", Name = "Expanded")]
    [C1VisualState(GroupName = "Expansion", Name = "Collapsed")]
    [C1VisualState(Condition = "ExpandDirection == ExpandDirection.Up", GroupName = "Direction", Name = "Up")]
    [C1VisualState(Condition = "ExpandDirection == ExpandDirection.Down", GroupName = "Direction", Name = "Down")]
    [C1VisualState(Condition = "ExpandDirection == ExpandDirection.Left", GroupName = "Direction", Name = "Left")]
    [C1VisualState(Condition = "ExpandDirection == ExpandDirection.Right", GroupName = "Direction", Name = "Right")]
    [TemplatePart(Name = "ExpandButton", Type = typeof(ExpanderButton))]
    [TemplateVisualState(Name = "Normal", GroupName = "CommonStates")]
    [TemplateVisualState(Name = "MouseOver", GroupName = "CommonStates")]
    [TemplateVisualState(Name = "Focused", GroupName = "CommonStates")]
    [TemplateVisualState(Name = "Disabled", GroupName = "CommonStates")]
    [TemplateVisualState(Name = "IconLeft", GroupName = "IconAlignmentStates")]
    [TemplateVisualState(Name = "IconRight", GroupName = "IconAlignmentStates")]
    [TemplateVisualState(Name = "Expanded", GroupName = "ExpansionStates")]
    [TemplateVisualState(Name = "Collapsed", GroupName = "ExpansionStates")]
    [TemplateVisualState(Name = "Up", GroupName = "DirectionStates")]
    [TemplateVisualState(Name = "Down", GroupName = "DirectionStates")]
    [TemplateVisualState(Name = "Left", GroupName = "DirectionStates")]
    [TemplateVisualState(Name = "Right", GroupName = "DirectionStates")]
    public class C1Expander : ContentControl, IDependencyObject, IDisposable
    {
        /// <summary>
        /// Each default here must match the default passed to the matching registration below; the
        /// properties read and write only the registered dependency properties, never these fields.
        /// </summary>
        [C1DependencyProperty(OnChangedNeedsValues = true, OnChangedEvent = true)]
        private bool _isExpanded = false;

        [C1DependencyProperty]
        private bool _isExpandable = true;

        [C1DependencyProperty]
        private ExpandDirection _expandDirection = ExpandDirection.Down;

        [C1DependencyProperty]
        private Style _expandIconStyle = null;

        [C1DependencyProperty]
        private C1IconTemplate _expandIconTemplate = C1IconTemplate.ChevronDown;

        [C1DependencyProperty]
        private object _header = null;

        [C1DependencyProperty]
        private DataTemplate _headerTemplate = null;

        [C1DependencyProperty]
        private Style _headerStyle = null;

        [C1DependencyProperty]
        private ExpanderIconAlignment _expandIconAlignment = ExpanderIconAlignment.Right;

        [C1DependencyProperty(ValidationCallback = nameof(C1View.OnValidateCornerRadius))]
        private CornerRadius _cornerRadius;

        [C1DependencyProperty]
        private Brush _mouseOverBrush = null;

        [C1DependencyProperty]
        private Brush _focusBrush = null;

        [C1DependencyProperty]
        private Brush _disabledBrush = null;

        [C1DependencyProperty]
        private Brush _expandedBackground = null;

        private ExpanderButton _elementExpandButton;

        static C1Expander()
        {
            // Makes the default style keyed by C1Expander supply the template; without it the
            // style for ContentControl would be looked up instead.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(C1Expander), new FrameworkPropertyMetadata(typeof(C1Expander)));
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="C1Expander"/> class.
        /// </summary>
        public C1Expander()
        {
            LicenseHelper.Validate(typeof(C1Expander), this);
            // Each of these events can change which CommonStates entry applies, so every handler
            // re-evaluates the whole priority chain rather than switching to one state directly.
            IsEnabledChanged += (s, e) =>
            {
                ChangeVisualStateCommon(true);
            };
            MouseEnter += (s, e) =>
            {
                ChangeVisualStateCommon(true);
            };
            MouseLeave += (s, e) =>
            {
                ChangeVisualStateCommon(true);
            };
            // GotFocus and LostFocus bubble, so focus moving into or out of child elements such as
            // the expand button also updates IsFocused. The flag must be set before
            // ChangeVisualStateCommon, which reads it.
            GotFocus += (s, e) =>
            {
                IsFocused = true;
                ChangeVisualStateCommon(true);
            };
            LostFocus += (s, e) =>
            {
                IsFocused = false;
                ChangeVisualStateCommon(true);
            };

            InitializeModel();
        }

        /// <summary>
        /// The finalizer path only marks the instance disposed; Dispose(false) skips the disposing
        /// branch, so the template part is never touched here.
        /// </summary>
        ~C1Expander()
        {
            Dispose(false);
        }

        #region C1TemplateControl

        /// <summary>
        /// Builds the visual tree.
        /// </summary>
        public override void OnApplyTemplate()
        {
            // A re-applied template replaces the expand button, so the Click handler must come off
            // the old part before the field is overwritten; otherwise the old button would still
            // drive this control.
            if (IsUIInitialized)
            {
                FinalizeUI();
            }

            base.OnApplyTemplate();

            // Set before the parts are wired so that Dispose and the next OnApplyTemplate know
            // FinalizeUI has to run.
            IsUIInitialized = true;

            // Null when the template has no part of that name or type; every later use of the
            // field checks for null or runs only from a handler attached to a non-null part.
            _elementExpandButton = GetTemplateChild("ExpandButton") as ExpanderButton;

            // Transitions are off so the freshly built template snaps to the current states
            // instead of animating from its defaults.
            ChangeVisualStateCommon(false);
            ChangeVisualStateIconAlignment(false);
            ChangeVisualStateExpansion(false);
            ChangeVisualStateDirection(false);

            InitializeUI();
        }

        #endregion C1TemplateControl

        #region IDisposable

        /// <summary>
        /// Gets a value indicating whether the element has been disposed
        /// or is in the process of disposing.
        /// </summary>
        public bool IsDisposed
        {
            get;
            private set;
        }

        /// <summary>
        /// Releases all resources used by this object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases all resources used by this object.
        /// </summary>
        /// <param name="disposing">
        /// If true, indicates that the Dispose() method was called, meaning we are
        /// disposing; otherwise we are finalizing.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // Calls after the first do nothing.
            if (!IsDisposed)
            {
                if (disposing)
                {
                    // The Click handler is removed before the button is released, so it is not
                    // left attached to a disposed part.
                    if (IsUIInitialized)
                    {
                        FinalizeUI();
                        IsUIInitialized = false;
                    }
                    _elementExpandButton?.Dispose();
                    _elementExpandButton = null;
                }

                IsDisposed = true;
            }
        }

        #endregion IDisposable

        #region Initialization

        private void InitializeModel()
        {

        }

        private void InitializeUI()
        {
            if (_elementExpandButton != null)
            {
                // Copies the current value because IsExpanded may have been set before the
                // template was applied, when there was no button to update.
                _elementExpandButton.IsChecked = IsExpanded;
                // With three-state off, a click only alternates between true and false, so
                // IsChecked is not null after a user click.
                _elementExpandButton.IsThreeState = false;
                _elementExpandButton.Click += OnExpandButtonClick;
            }

            OnExpandIconAlignmentChanged();
        }

        /// <summary>
        /// Turns a click on the expand button into an IsExpanded change that handlers of
        /// IsExpandedChanging can veto.
        /// </summary>
        private void OnExpandButtonClick(object sender, RoutedEventArgs e)
        {
            // While IsExpandable is false a click neither raises IsExpandedChanging nor changes
            // IsExpanded.
            if (!IsExpandable)
            {
                _elementExpandButton.IsChecked = IsExpanded;
                return;
            }

            // ToggleButton flips IsChecked before raising Click, so IsChecked already holds the
            // requested value here.
            if (_elementExpandButton.IsChecked != null)
            {
                bool newIsExpanded = _elementExpandButton.IsChecked.Value;
                PropertyChangingEventArgs<bool> propertyChangingEventArgs = new PropertyChangingEventArgs<bool>()
                {
                    OldValue = IsExpanded,
                    NewValue = newIsExpanded
                };
                // Raised only for clicks on the expand button; setting IsExpanded from code or a
                // binding skips it and cannot be cancelled. Handlers run synchronously and may set
                // Cancel before it is read below.
                IsExpandedChanging?.Invoke(this, propertyChangingEventArgs);
                
                if (!propertyChangingEventArgs.Cancel) 
                {
                    // Runs the changed callback, which moves to the Expanded or Collapsed state
                    // and raises IsExpandedChanged.
                    IsExpanded = newIsExpanded;
                }
                else
                {
                    // The click has already flipped the button, so it is put back to match the
                    // unchanged IsExpanded.
                    _elementExpandButton.IsChecked = IsExpanded;
                }
            }
        }

        /// <summary>
        /// The <see cref="IsExpandedChanging"/> event is raised when the property value changing.
        /// You can cancel changing of property by setting the Cancel property of PropertyChangingEventArgs to true.
        /// </summary>
        public event EventHandler<PropertyChangingEventArgs<bool>> IsExpandedChanging;

        /// <summary>
        /// Gets or sets a value indicating if the expander is UI initialized.
        /// </summary>
        private bool IsUIInitialized
        {
            // True from the first OnApplyTemplate until Dispose; while true, FinalizeUI must run
            // before the button field is replaced or released.
            get;
            set;
        }

        private void FinalizeUI()
        {
            if (_elementExpandButton != null)
            {
                _elementExpandButton.Click -= OnExpandButtonClick;
            }
        }

        #endregion Initialization

        #region Properties
        /// <summary>
        /// Gets a value indicating whether the <see cref="C1Expander"/> is focused.
        /// </summary>
        public bool IsFocused
        {
            // Hides the inherited UIElement.IsFocused. It is updated only by this control's
            // GotFocus and LostFocus handlers and drives the Focused visual state.
            get;
            private set;
        }

        /// <summary>
        /// Gets or sets whether the expander is expanded.
        /// </summary>
        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }

        // The DependencyProperty for the C1Expander.IsExpanded property.
        public static readonly DependencyProperty IsExpandedProperty =
            DependencyPropertyEx.Register<C1Expander, bool>(nameof(IsExpanded), false
                , null
                , (c, o, n) =>
                {
                    // Visual state and button are updated before IsExpandedChanged handlers run,
                    // so handlers see them already in the new state. This callback runs for every
                    // change, including ones made in code.
                    c.OnIsExpandedChanged(o, n);
                    c.IsExpandedChanged?.Invoke(c, new PropertyChangedEventArgs<bool>() { OldValue = o, NewValue = n });
                }, null, false
            );

        private void OnIsExpandedChanged(bool oldValue, bool newValue)
        {
            ChangeVisualStateExpansion(true);
            if (_elementExpandButton != null)
            {
                // Keeps the button in step when IsExpanded is changed in code; after a click it
                // writes the value the button already has.
                _elementExpandButton.IsChecked = IsExpanded;
            }
            
        }

        /// <summary>
        /// The <see cref="IsExpandedChanged"/> event class is raised when the property value is changed.
        /// </summary>
        public event EventHandler<PropertyChangedEventArgs<bool>> IsExpandedChanged;

        /// <summary>
        /// Gets or sets a value indicating whether the <see cref="C1Expander"/> is expandable.
        /// </summary>
        public bool IsExpandable
        {
            get { return (bool)GetValue(IsExpandableProperty); }
            set { SetValue(IsExpandableProperty, value); }
        }

        // The DependencyProperty for the C1Expander.IsExpandable property.
        public static readonly DependencyProperty IsExpandableProperty =
            DependencyPropertyEx.Register<C1Expander, bool>(nameof(IsExpandable), true
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the direction in which an expanded <see cref="C1Expander"/> opens.
        /// </summary>
        public ExpandDirection ExpandDirection
        {
            get { return (ExpandDirection)GetValue(ExpandDirectionProperty); }
            set { SetValue(ExpandDirectionProperty, value); }
        }

        // The DependencyProperty for the C1Expander.ExpandDirection property.
        public static readonly DependencyProperty ExpandDirectionProperty =
            DependencyPropertyEx.Register<C1Expander, ExpandDirection>(nameof(ExpandDirection), ExpandDirection.Down
                , null
                , (c, o, n) => c.OnExpandDirectionChanged(), null, false
            );

        private void OnExpandDirectionChanged()
        {
            ChangeVisualStateDirection(true);
        }

        /// <summary>
        /// Gets or sets the style of the expand icon button.
        /// </summary>
        public Style ExpandIconStyle
        {
            get { return (Style)GetValue(ExpandIconStyleProperty); }
            set { SetValue(ExpandIconStyleProperty, value); }
        }

        // The DependencyProperty for the C1Expander.ExpandIconStyle property.
        public static readonly DependencyProperty ExpandIconStyleProperty =
            DependencyPropertyEx.Register<C1Expander, Style>(nameof(ExpandIconStyle), null
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the template of the expand icon button.
        /// </summary>
        public C1IconTemplate ExpandIconTemplate
        {
            get { return (C1IconTemplate)GetValue(ExpandIconTemplateProperty); }
            set { SetValue(ExpandIconTemplateProperty, value); }
        }

        // The DependencyProperty for the C1Expander.ExpandIconTemplate property.
        public static readonly DependencyProperty ExpandIconTemplateProperty =
            DependencyPropertyEx.Register<C1Expander, C1IconTemplate>(nameof(ExpandIconTemplate), C1IconTemplate.ChevronDown
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the text content of the <see cref="C1Expander"/>.
        /// </summary>
        public object Header
        {
            get { return GetValue(HeaderProperty); }
            set { SetValue(HeaderProperty, value); }
        }

        // The DependencyProperty for the C1Expander.Header property.
        public static readonly DependencyProperty HeaderProperty =
            DependencyPropertyEx.Register<C1Expander, object>(nameof(Header), null
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the template of the header.
        /// </summary>
        public DataTemplate HeaderTemplate
        {
            get { return (DataTemplate)GetValue(HeaderTemplateProperty); }
            set { SetValue(HeaderTemplateProperty, value); }
        }

        // The DependencyProperty for the C1Expander.HeaderTemplate property.
        public static readonly DependencyProperty HeaderTemplateProperty =
            DependencyPropertyEx.Register<C1Expander, DataTemplate>(nameof(HeaderTemplate), null
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the style of the header.
        /// </summary>
        public Style HeaderStyle
        {
            get { return (Style)GetValue(HeaderStyleProperty); }
            set { SetValue(HeaderStyleProperty, value); }
        }

        // The DependencyProperty for the C1Expander.HeaderStyle property.
        public static readonly DependencyProperty HeaderStyleProperty =
            DependencyPropertyEx.Register<C1Expander, Style>(nameof(HeaderStyle), null
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the alignment of the expand icon.
        /// </summary>
        public ExpanderIconAlignment ExpandIconAlignment
        {
            get { return (ExpanderIconAlignment)GetValue(ExpandIconAlignmentProperty); }
            set { SetValue(ExpandIconAlignmentProperty, value); }
        }

        // The DependencyProperty for the C1Expander.ExpandIconAlignment property.
        public static readonly DependencyProperty ExpandIconAlignmentProperty =
            DependencyPropertyEx.Register<C1Expander, ExpanderIconAlignment>(nameof(ExpandIconAlignment), ExpanderIconAlignment.Right
                , null
                , (c, o, n) => c.OnExpandIconAlignmentChanged(), null, false
            );

        private void OnExpandIconAlignmentChanged()
        {
            ChangeVisualStateIconAlignment(true);
        }

        /// <summary>
        /// Gets or sets the border corners style of the control.
        /// </summary>
        public CornerRadius CornerRadius
        {
            get { return (CornerRadius)GetValue(CornerRadiusProperty); }
            set { SetValue(CornerRadiusProperty, value); }
        }

        // The DependencyProperty for the C1Expander.CornerRadius property.
        public static readonly DependencyProperty CornerRadiusProperty =
            DependencyPropertyEx.Register<C1Expander, CornerRadius>(nameof(CornerRadius), default(CornerRadius)
                , null
                , (c, o, n) => { }, C1View.OnValidateCornerRadius, false
            );

        /// <summary>
        /// Gets or sets the color of the header when the mouse hovers.
        /// </summary>
        public Brush MouseOverBrush
        {
            get { return (Brush)GetValue(MouseOverBrushProperty); }
            set { SetValue(MouseOverBrushProperty, value); }
        }

        // The DependencyProperty for the C1Expander.MouseOverBrush property.
        public static readonly DependencyProperty MouseOverBrushProperty =
            DependencyPropertyEx.Register<C1Expander, Brush>(nameof(MouseOverBrush), null
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the color of the header when the expander is focused.
        /// </summary>
        public Brush FocusBrush
        {
            get { return (Brush)GetValue(FocusBrushProperty); }
            set { SetValue(FocusBrushProperty, value); }
        }

        // The DependencyProperty for the C1Expander.FocusBrush property.
        public static readonly DependencyProperty FocusBrushProperty =
            DependencyPropertyEx.Register<C1Expander, Brush>(nameof(FocusBrush), null
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the color of the header when the expander is disabled.
        /// </summary>
        public Brush DisabledBrush
        {
            get { return (Brush)GetValue(DisabledBrushProperty); }
            set { SetValue(DisabledBrushProperty, value); }
        }

        // The DependencyProperty for the C1Expander.DisabledBrush property.
        public static readonly DependencyProperty DisabledBrushProperty =
            DependencyPropertyEx.Register<C1Expander, Brush>(nameof(DisabledBrush), null
                , null
                , (c, o, n) => { }, null, false
            );

        /// <summary>
        /// Gets or sets the background of the content when the expander is expanded.
        /// </summary>
        public Brush ExpandedBackground
        {
            get { return (Brush)GetValue(ExpandedBackgroundProperty); }
            set { SetValue(ExpandedBackgroundProperty, value); }
        }

        // The DependencyProperty for the C1Expander.ExpandedBackground property.
        public static readonly DependencyProperty ExpandedBackgroundProperty =
            DependencyPropertyEx.Register<C1Expander, Brush>(nameof(ExpandedBackground), null
                , null
                , (c, o, n) => { }, null, false
            );
        #endregion Properties

        /// <summary>
        /// Changes to the visual state that is defined by the Common state group.
        /// </summary>
        /// <param name="useTransitions">
        /// A Boolean value that determines whether to use state transitions when updating the visual state.
        /// </param>
        protected void ChangeVisualStateCommon(bool useTransitions)
        {
            // Priority is Disabled, then Focused, then MouseOver, then Normal: a focused expander
            // under the mouse shows Focused, and a disabled one ignores focus and hover.
            if (!IsEnabled)
            {
                VisualStateManagerEx.GoToState(this, "Disabled", useTransitions);
            }
            else if (IsFocused)
            {
                VisualStateManagerEx.GoToState(this, "Focused", useTransitions);
            }
            else if (IsMouseOver)
            {
                VisualStateManagerEx.GoToState(this, "MouseOver", useTransitions);
            }
            else
            {
                VisualStateManagerEx.GoToState(this, "Normal", useTransitions);
            }
        }

        /// <summary>
        /// Changes to the visual state that is defined by the IconAlignment state group.
        /// </summary>
        /// <param name="useTransitions">
        /// A Boolean value that determines whether to use state transitions when updating the visual state.
        /// </param>
        protected void ChangeVisualStateIconAlignment(bool useTransitions)
        {
            // Any value other than Left, including one cast from an undefined number, maps to
            // IconRight.
            if (ExpandIconAlignment == ExpanderIconAlignment.Left)
            {
                VisualStateManagerEx.GoToState(this, "IconLeft", useTransitions);
            }
            else
            {
                VisualStateManagerEx.GoToState(this, "IconRight", useTransitions);
            }
        }

        /// <summary>
        /// Changes to the visual state that is defined by the Expansion state group.
        /// </summary>
        /// <param name="useTransitions">
        /// A Boolean value that determines whether to use state transitions when updating the visual state.
        /// </param>
        protected void ChangeVisualStateExpansion(bool useTransitions)
        {
            if (IsExpanded)
            {
                VisualStateManagerEx.GoToState(this, "Expanded", useTransitions);
            }
            else
            {
                VisualStateManagerEx.GoToState(this, "Collapsed", useTransitions);
            }
        }

        /// <summary>
        /// Changes to the visual state that is defined by the Direction state group.
        /// </summary>
        /// <param name="useTransitions">
        /// A Boolean value that determines whether to use state transitions when updating the visual state.
        /// </param>
        protected void ChangeVisualStateDirection(bool useTransitions)
        {
            // The four branches cover every defined ExpandDirection; a value outside them leaves
            // the Direction state as it was.
            if (ExpandDirection == ExpandDirection.Up)
            {
                VisualStateManagerEx.GoToState(this, "Up", useTransitions);
            }
            else if (ExpandDirection == ExpandDirection.Down)
            {
                VisualStateManagerEx.GoToState(this, "Down", useTransitions);
            }
            else if (ExpandDirection == ExpandDirection.Left)
            {
                VisualStateManagerEx.GoToState(this, "Left", useTransitions);
            }
            else if (ExpandDirection == ExpandDirection.Right)
            {
                VisualStateManagerEx.GoToState(this, "Right", useTransitions);
            }
        }
    }

    /// <summary>
    /// Represents an Expander button of <see cref="C1Expander"/> class.
    /// </summary>
    public class ExpanderButton : C1ToggleButton
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ExpanderButton"/> class.
        /// </summary>
        public ExpanderButton()
        {
            // override button style and template:
            DefaultStyleKey = typeof(ExpanderButton);
        }
    }
}
