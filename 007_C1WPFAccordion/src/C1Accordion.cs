#nullable enable
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using C1.CodeGeneration;
using C1.WPF.Core;
namespace C1.WPF.Accordion
{
    /// <summary>
    ///  Represents a control that contains multiple panels into which you can place content.
    /// </summary>
    [C1Control]
    [StyleTypedProperty(Property = nameof(HeaderStyle), StyleTargetType = typeof(ExpanderButton))]
    [StyleTypedProperty(Property = nameof(ItemContainerStyle), StyleTargetType = typeof(C1Expander))]
    public class C1Accordion : C1.WPF.Core.C1HeaderedItemsControl
    {
        #region fields

        /// <summary>
        /// This holds the single open expander in One and Collapsible modes. In Any mode it holds
        /// the last expander that changed.
        /// </summary>
        private C1Expander? _expanded;
        /// <summary>
        /// This is a re-entrancy guard. Setting IsExpanded inside OnItemIsExpandedChanged raises
        /// IsExpandedChanged again, which would otherwise recurse.
        /// </summary>
        private bool _updating;
        private AccordionPanel? _panel;

        [C1DependencyProperty]
        private bool _fill;

        [C1DependencyProperty]
        private ExpandDirection _expandDirection;

        [C1DependencyProperty]
        private ExpandMode _expandMode;

        [C1DependencyProperty]
        private Style? _expandIconStyle;

        [C1DependencyProperty]
        private C1.WPF.Core.C1IconTemplate _expandIconTemplate = C1.WPF.Core.C1IconTemplate.ChevronDown;

        [C1DependencyProperty]
        private ExpanderIconAlignment _expandIconAlignment = ExpanderIconAlignment.Right;

        [C1DependencyProperty]
        private Style? _headerStyle;

        #endregion fields

        #region ctor
        static C1Accordion()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(C1Accordion), new FrameworkPropertyMetadata(typeof(C1Accordion)));
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="C1Accordion"/> class.
        /// </summary>
        public C1Accordion()
        {
            C1.Util.Licensing.LicenseHelper.Validate(typeof(C1Accordion), this);
            InitializeModel();
        }
        #endregion ctor

        #region Overrides

        /// <summary>
        /// Overrides <see cref="Control.OnApplyTemplate"/>.
        /// </summary>
        public override void OnApplyTemplate()
        {
            // When the template is reapplied, the cached panel is dropped so that the next Panel
            // access finds the new items host.
            if (IsUIInitialized)
            {
                FinalizeUI();
            }

            base.OnApplyTemplate();
            IsUIInitialized = true;
        }

        protected override void Dispose(bool disposing)
        {
            if (!IsDisposed)
            {
                // free managed resources
                if (disposing && IsUIInitialized)
                {
                    FinalizeUI();
                    IsUIInitialized = false;
                }
            }

            base.Dispose(disposing);
        }

        #endregion Overrides

        #region implementation

        private bool IsUIInitialized
        {
            get;
            set;
        }

        private void InitializeModel()
        {
        }

        private void FinalizeUI()
        {
            if (_panel != null)
            {
                _panel = null;
            }
        }

        #endregion implementation

        #region properties

        /// <summary>
        /// Gets the item that is currently expanded.
        /// </summary>
        public object? ExpandedItem
        {
            get
            {
                if (_expanded == null || Panel == null)
                {
                    return null;
                }

                // The expander is mapped back to its item by position, which relies on Children
                // and Items sharing the same order. An expander that is not found, or an index
                // past Items, gives null.
                int index = Panel.Children.IndexOf(_expanded);
                if (index >= 0 && Items.Count > index)
                {
                    return Items[index];
                }

                return null;
            }
        }

        /// <summary>
        /// Occurs when the expanded state of an item changes.
        /// </summary>
        public event EventHandler? IsItemExpandedChanged;

        /// <summary>
        /// Gets or sets a value indicating whether AccordionPanel control stretches the expanded item to fill the 
        /// available space. 
        /// </summary>
        public bool Fill
        {
            get { return (bool)GetValue(FillProperty); }
            set { SetValue(FillProperty, value); }
        }

        /// <summary>
        /// Gets or sets a value that indicates where the expanded item will be displayed.
        /// </summary>
        public ExpandDirection ExpandDirection
        {
            get { return (ExpandDirection)GetValue(ExpandDirectionProperty); }
            set { SetValue(ExpandDirectionProperty, value); }
        }

        /// <summary>
        /// Gets or sets a value indicates whether one or more item can be open at the same time.
        /// </summary>
        public ExpandMode ExpandMode
        {
            get { return (ExpandMode)GetValue(ExpandModeProperty); }
            set { SetValue(ExpandModeProperty, value); }
        }

        /// <summary>
        /// Handles changes to the ExpandMode property.
        /// </summary>
        private void OnExpandModeChanged()
        {
            // Any mode clears tracking, and the update below then changes nothing. One mode picks
            // the first item that is itself an expander, or else the first panel child.
            // Collapsible mode keeps the current choice.
            if (ExpandMode == ExpandMode.Any)
            {
                _expanded = null;
            }
            else if (ExpandMode == ExpandMode.One)
            {
                _expanded = Items.OfType<C1Expander>().FirstOrDefault();
                if (_expanded == null && Panel != null && Panel.Children.Count > 0)
                {
                    _expanded = Panel.Children?[0] as C1Expander;
                }
            }

            UpdateAccordionItemsIsExpanded();
        }

        /// <summary>
        /// Gets or sets a style for the expand/collapse icon.
        /// </summary>
        public Style ExpandIconStyle
        {
            get { return (Style)GetValue(ExpandIconStyleProperty); }
            set { SetValue(ExpandIconStyleProperty, value); }
        }

        /// <summary>
        /// Gets or sets a icon template for the expand/collapse icon.
        /// </summary>
        public C1.WPF.Core.C1IconTemplate ExpandIconTemplate
        {
            get { return (C1.WPF.Core.C1IconTemplate)GetValue(ExpandIconTemplateProperty); }
            set { SetValue(ExpandIconTemplateProperty, value); }
        }

        /// <summary>
        /// Gets or sets a value that indicates the alignment of the expand/collapse icon.
        /// </summary>
        public ExpanderIconAlignment ExpandIconAlignment
        {
            get { return (ExpanderIconAlignment)GetValue(ExpandIconAlignmentProperty); }
            set { SetValue(ExpandIconAlignmentProperty, value); }
        }

        /// <summary>
        /// Gets or sets a style for the header.
        /// </summary>
        public Style HeaderStyle
        {
            get { return (Style)GetValue(HeaderStyleProperty); }
            set { SetValue(HeaderStyleProperty, value); }
        }

        #endregion

        #region dependency property

        /// <summary>
        /// Identifies the Fill dependency property.
        /// </summary>
        public static readonly DependencyProperty FillProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<C1Accordion, bool>(
                nameof(Fill),
                false, null, (c, o, n) => { }, null, false);

        /// <summary>
        /// Identifies the ExpandDirection dependency property.
        /// </summary>
        public static readonly DependencyProperty ExpandDirectionProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<C1Accordion, ExpandDirection>(
                nameof(ExpandDirection),
                ExpandDirection.Down, null, (c, o, n) => { }, null, false);

        /// <summary>
        /// Identifies the ExpandMode dependency property.
        /// </summary>
        public static readonly DependencyProperty ExpandModeProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<C1Accordion, ExpandMode>(
                nameof(ExpandMode),
                ExpandMode.One, null, (c, o, n) => { c.OnExpandModeChanged(); }, null, false);

        /// <summary>
        /// Identifies the ExpandIconStyle dependency property.
        /// </summary>
        public static readonly DependencyProperty ExpandIconStyleProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<C1Accordion, Style>(
                nameof(ExpandIconStyle),
                null, null, (c, o, n) => { }, null, false);

        /// <summary>
        /// Identifies the ExpandIconTemplate dependency property.
        /// </summary>
        public static readonly DependencyProperty ExpandIconTemplateProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<C1Accordion, C1.WPF.Core.C1IconTemplate>(
                nameof(ExpandIconTemplate),
                C1.WPF.Core.C1IconTemplate.ChevronDown, null, (c, o, n) => { }, null, false);

        /// <summary>
        /// Identifies the ExpandIconAlignment dependency property.
        /// </summary>
        public static readonly DependencyProperty ExpandIconAlignmentProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<C1Accordion, ExpanderIconAlignment>(
                nameof(ExpandIconAlignment),
                ExpanderIconAlignment.Right, null, (c, o, n) => { }, null, false);

        /// <summary>
        /// Identifies the HeaderStyle dependency property.
        /// </summary>
        public static readonly DependencyProperty HeaderStyleProperty =
            C1.WPF.Core.DependencyPropertyEx.Register<C1Accordion, Style>(
                nameof(HeaderStyle),
                null, null, (c, o, n) => { }, null, false);
        #endregion

        #region UI

        /// <summary>
        /// Gets top accordion panel.
        /// </summary>
        public AccordionPanel? Panel
        {
            get
            {
                if (_panel == null)
                {
                    // Panel stays null until an AccordionPanel items host is found, and each
                    // access retries the lookup. InitializePanel runs once per cached panel.
                    _panel = (this as ItemsControl)?.GetItemsHost(true) as AccordionPanel;
                    if (_panel != null)
                    {
                        InitializePanel();
                    }
                }

                return _panel;
            }
        }

        /// <summary>
        /// Configures the C1Accordion.Panel control with the desired properties.
        /// </summary>
        private void InitializePanel()
        {
            // These bindings carry Fill and ExpandDirection to the panel, whose change handlers
            // relayout and push the direction down to the expanders.
            Panel!.SetBinding(
                AccordionPanel.FillProperty,
                this,
                nameof(Fill),
                BindingMode.Default,
                null,
                true);

            Panel!.SetBinding(
                AccordionPanel.ExpandDirectionProperty,
                this,
                nameof(ExpandDirection),
                BindingMode.Default,
                null,
                true);
        }
        #endregion UI

        #region methods

        private void OnIsItemExpandedChanged(object sender, C1.WPF.Core.PropertyChangedEventArgs<bool> e)
        {
            OnItemIsExpandedChanged((sender as C1Expander)!);
            // Internal bookkeeping runs before external handlers. Because of this, when an item
            // opens, the event for the item it closes fires before the event for the sender.
            if (IsItemExpandedChanged != null)
            {
                IsItemExpandedChanged.Invoke(sender, e);
            }
        }

        /// <summary>
        /// Should be call when an item property is changed.
        /// </summary>
        /// <param name="sender">The expander whose expanded state changed.</param>
        internal void OnItemIsExpandedChanged(C1Expander sender)
        {
            if (_updating)
            {
                return;
            }

            _updating = true;
            // In One and Collapsible modes, opening an item closes the previously tracked one. In
            // One mode, collapsing the tracked item reopens it, so one item always stays open. In
            // Collapsible mode it may close, and _expanded still points to it.
            if (this.ExpandMode == ExpandMode.One || this.ExpandMode == ExpandMode.Collapsible)
            {
                if (sender.IsExpanded)
                {
                    if (this._expanded != null && this._expanded != sender)
                    {
                        // This raises IsExpandedChanged for the other expander. The _updating flag
                        // makes that nested call return at once.
                        this._expanded.IsExpanded = false;
                    }

                    this._expanded = sender;
                }
                else if (sender == this._expanded && this.ExpandMode == ExpandMode.One)
                {
                    this._expanded.IsExpanded = true;
                }
            }
            else
            {
                // In Any mode, only the last expander whose state changed is recorded. No other
                // item is touched.
                this._expanded = sender;
            }

            _updating = false;
        }

        private void UpdateAccordionItemsIsExpanded()
        {
            if (this.ExpandMode == ExpandMode.One || this.ExpandMode == ExpandMode.Collapsible)
            {
                if (Panel != null)
                {
                    // Only the tracked expander stays open. When _expanded is null, all of them
                    // close.
                    foreach (C1Expander expander in Panel.Children)
                    {
                        expander.IsExpanded = expander == _expanded;
                    }
                }
            }
        }

        /// <summary>
        /// Gets an indicator whether the item should hold itself in a container.
        /// </summary>
        /// <param name="item">The item that is supposed to be determined.</param>
        /// <returns>True if its own container; otherwise false.</returns>
        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            // Items that are already C1Expander instances serve as their own containers.
            return item is C1Expander;
        }

        /// <summary>
        /// Returns the container element for this panel.
        /// </summary>
        /// <returns>The container element.</returns>
        protected override DependencyObject GetContainerForItemOverride()
        {
            return new C1Expander();
        }

        /// <summary>
        /// Prepares the element to display the item.
        /// </summary>
        /// <param name="element">Element used to display the specified item.</param>
        /// <param name="item">The item the element should display.</param>
        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            var expander = (element as C1Expander)!;
            // Reading Panel looks up the items host and binds it before the first container is
            // configured.
            _ = this.Panel;
            base.PrepareContainerForItemOverride(element, item);
            // The direction is copied once, not bound. Later changes reach the expander through
            // the panel's ExpandDirection handler.
            expander.ExpandDirection = this.ExpandDirection;
            expander.IsExpandedChanged += new EventHandler<C1.WPF.Core.PropertyChangedEventArgs<bool>>(OnIsItemExpandedChanged);
            expander.SetBinding(StyleProperty, this, nameof(ItemContainerStyle));
            expander.SetBinding(BackgroundProperty, this, nameof(Background));
            expander.SetBinding(C1Expander.ExpandIconStyleProperty, this, nameof(ExpandIconStyle));
            expander.SetBinding(C1Expander.ExpandIconTemplateProperty, this, nameof(ExpandIconTemplate));
            expander.SetBinding(C1Expander.ExpandIconAlignmentProperty, this, nameof(ExpandIconAlignment));
            expander.SetBinding(C1Expander.HeaderStyleProperty, this, nameof(HeaderStyle));
            expander.SetBinding(C1Expander.HeaderTemplateProperty, this, nameof(HeaderTemplate));
            expander.SetBinding(C1Expander.ExpandIconAlignmentProperty, this, nameof(ExpandIconAlignment));
            // Only the first container prepared while nothing is tracked is opened. The call below
            // then records it, so later containers start in their own state.
            if (this._expanded == null)
            {
                expander.IsExpanded = true;
            }

            // Running the mode rules here means a newly prepared expander that is already open
            // closes the tracked one in One and Collapsible modes.
            OnItemIsExpandedChanged(expander);
        }

        /// <summary>
        /// Undoing the association between an item and the container that displays it.
        /// </summary>
        /// <param name="element">Element used to display the specified item.</param>
        /// <param name="item">The item to check.</param>
        protected override void ClearContainerForItemOverride(DependencyObject element, object item)
        {
            (element as C1Expander)!.IsExpandedChanged -= new EventHandler<C1.WPF.Core.PropertyChangedEventArgs<bool>>(OnIsItemExpandedChanged);
            if (this._expanded == element)
            {
                this._expanded = null;
            }

            base.ClearContainerForItemOverride(element, item);

            element.ClearValue(StyleProperty);
            element.ClearValue(BackgroundProperty);
            element.ClearValue(HeaderStyleProperty);
            element.ClearValue(HeaderTemplateProperty);
            element.ClearValue(ExpandIconAlignmentProperty);
            element.ClearValue(ExpandIconStyleProperty);
            element.ClearValue(ExpandIconTemplateProperty);
            element.ClearValue(ExpandIconAlignmentProperty);

            // This runs in every mode. After a container is removed, if no remaining expander is
            // open, the first one is opened. The removed element is skipped because it can still
            // be in Children.
            if (this.Panel != null)
            {
                C1Expander? firstExpander = null;
                foreach (UIElement child in this.Panel.Children)
                {
                    // get first expandable item
                    var itemExpander = child as C1Expander;
                    if (itemExpander != null && element != itemExpander)
                    {
                        if (itemExpander.IsExpanded)
                        {
                            // found an item that is already expanded
                            // no need to set any item to expanded
                            firstExpander = null;
                            break;
                        }
                        else if (firstExpander == null)
                        {
                            firstExpander = itemExpander;
                        }
                    }
                }

                if (firstExpander != null)
                {
                    // Opening this expander raises IsExpandedChanged, so tracking moves to it
                    // through OnItemIsExpandedChanged.
                    firstExpander.IsExpanded = true;
                }
            }
        }
        #endregion
    }
}
