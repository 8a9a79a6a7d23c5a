namespace C1.WPF.TreeView
{
	using C1.CodeGeneration;
	using System;
	using System.Windows;
	using System.Windows.Media;
	using System.Windows.Controls;
	using System.Windows.Data;
	using System.Windows.Shapes;
	using System.Windows.Input;
	using C1.WPF.Core;
	using System.Collections.Specialized;
	using System.ComponentModel;
	using System.Collections;
	using System.Collections.Generic;
	using System.Linq;
    using System.Linq.Expressions;
    using System.Windows.Controls.Primitives;
    using System.Windows.Automation;
    using System.Runtime.CompilerServices;

	/// <summary>
	/// Represents an item of a <see cref="C1TreeView"/> control.
	/// </summary>
	[C1ControlAttribute(NeedsInitializeStatic = true)]
	[C1TemplatePart(Name = "HeaderPanel", Type = typeof(Grid))]
	[C1TemplatePart(Name = "Header", Type = typeof(ContentControl))]
	[C1TemplatePart(Name = "ExpandButton", Type = typeof(ToggleButton))]
	[C1TemplatePart(Name = "ChildrenPanel", Type = typeof(ItemsPresenter))]
	[C1TemplatePart(Name = "HeaderPanelContainer", Type = typeof(Grid))]
	[C1TemplatePart(Name = "MouseOverElement", Type = typeof(UIElement))]
	[C1TemplatePart(Name = "CheckBox", Type = typeof(C1CheckBox))]
	[C1VisualState(Name = "Expanded", GroupName = "ExpandedStates", Condition = "IsExpanded")]
	[C1VisualState(Name = "Collapsed", GroupName = "ExpandedStates")]
	[TemplatePart(Name = "HeaderPanel", Type = typeof(Grid))]
	[TemplatePart(Name = "Header", Type = typeof(ContentControl))]
	[TemplatePart(Name = "ExpandButton", Type = typeof(ToggleButton))]
	[TemplatePart(Name = "ChildrenPanel", Type = typeof(ItemsPresenter))]
	[TemplatePart(Name = "HeaderPanelContainer", Type = typeof(Grid))]
	[TemplatePart(Name = "MouseOverElement", Type = typeof(UIElement))]
	[TemplatePart(Name = "CheckBox", Type = typeof(C1CheckBox))]

	[TemplateVisualState(GroupName = "ExpandedStatesStates", Name = "Expanded")]
	[TemplateVisualState(GroupName = "ExpandedStatesStates", Name = "Collapsed")]
	public class C1TreeViewItem : C1HierarchicalPresenter
	{
		private bool _parentCheckedChange, _keyPressed, _isRightTapped, _ensureVisible;
		private C1TapHelper _tapHelper;
		private RoutedEventHandler _loadedHandler, _unloadedHandler;
        private C1TreeViewPanel _panel;

        [C1DependencyProperty]
        private bool _showCheckBox;
        [C1DependencyProperty]
        private TextAlignment _textAlignment;
        [C1DependencyProperty]
        private TextDecorationCollection _textDecorations;
        [C1DependencyProperty]
        private TextWrapping _textWrapping;
        [C1DependencyProperty]
        private bool _isSelected;
        [C1DependencyProperty(OnChangedNeedsValues = true)]
        private bool _isExpanded;
        [C1DependencyProperty]
        private DataTemplate _editTemplate;
        [C1DependencyProperty]
        private double _lineThickness;
        [C1DependencyProperty]
        private DoubleCollection _lineDashArray;
		[C1DependencyProperty]
		private Brush _mouseOverBrush;
		[C1DependencyProperty]
		private Brush _selectedBackground;

		internal static readonly DependencyProperty ShowLinesProperty =
			DependencyProperty.Register("ShowLines", typeof(bool), typeof(C1TreeViewItem), new PropertyMetadata(false, ShowLinesChanged));

		internal static readonly DependencyProperty PositionProperty =
			DependencyProperty.Register("Position", typeof(ItemPosition), typeof(C1TreeViewItem), new PropertyMetadata(ItemPosition.Normal, IsLastItemChanged));

		[C1DependencyProperty]
		private Nullable<bool> _isChecked = false;

		[C1DependencyProperty]
		private Brush _lineStroke = new SolidColorBrush(Colors.Black);

		#region Element Fields
		private C1TreeViewLine _elementLine;
		private Grid _elementHeaderPanel;
		private ContentControl _elementHeader;
		private ToggleButton _elementExpandButton;
		private ItemsPresenter _elementChildrenPanel;
		private Grid _elementHeaderPanelContainer;
		private UIElement _elementMouseOverElement;
		private C1CheckBox _elementCheckBox;
		#endregion

		static C1TreeViewItem()
		{
			DefaultStyleKeyProperty.OverrideMetadata(typeof(C1TreeViewItem), new FrameworkPropertyMetadata(typeof(C1TreeViewItem)));
			InitializeStatic();
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="C1TreeViewItem"/> class.
		/// </summary>
		public C1TreeViewItem()
		{
            C1.Util.Licensing.LicenseHelper.Validate(typeof(C1TreeViewItem), this);
            InitializeModel();
		}

		/// <summary>
		/// Builds the visual tree of the item when a new template is applied.
		/// </summary>
		public override void OnApplyTemplate()
		{
			// Header content from the previous template is released first. A WPF element can have
			// only one logical parent, so the new template's ContentControl could not host the
			// header while the old one still holds it.
			if (IsUIInitialized)
			{
				FinalizeUI();
			}

			base.OnApplyTemplate();
			// Set before InitializeUI, so the template-dependent block in InitializeUI always runs
			// from here.
			IsUIInitialized = true;

			_elementHeaderPanel = GetTemplateChild("HeaderPanel") as Grid;
			_elementHeader = GetTemplateChild("Header") as ContentControl;
			_elementExpandButton = GetTemplateChild("ExpandButton") as ToggleButton;
			_elementChildrenPanel = GetTemplateChild("ChildrenPanel") as ItemsPresenter;
			_elementHeaderPanelContainer = GetTemplateChild("HeaderPanelContainer") as Grid;
			_elementMouseOverElement = GetTemplateChild("MouseOverElement") as UIElement;
			_elementCheckBox = GetTemplateChild("CheckBox") as C1CheckBox;

			// No transitions, so a freshly applied template starts directly in the current
			// expanded state.
			ChangeVisualStateExpandedStates(false);
			InitializeUI();
		}

		/// <summary>
		/// Releases the template parts held by the item.
		/// </summary>
		/// <param name="disposing">True when called from Dispose.</param>
		protected override void Dispose(bool disposing)
		{
			// Header content is released, and the check box disposed, before the element
			// references are dropped.
			if (!IsDisposed && disposing)
			{
				if (IsUIInitialized)
				{
					FinalizeUI();
					IsUIInitialized = false;
				}

				_elementCheckBox?.Dispose();
				_elementHeaderPanel = null;
				_elementHeader = null;
				_elementExpandButton = null;
				_elementChildrenPanel = null;
				_elementHeaderPanelContainer = null;
				_elementMouseOverElement = null;
				_elementCheckBox = null;
			}
			base.Dispose(disposing);
		}

		private static void InitializeStatic()
		{
			IsTabStopProperty.OverrideMetadata(typeof(C1TreeViewItem), new FrameworkPropertyMetadata(true));
		}

		private void InitializeModel()
		{
			KeyDown += new KeyEventHandler(OnKeyDown);
			// Marking this handled stops ancestor ScrollViewers from scrolling on their own when
			// the item gets focus. Scrolling is left to EnsureVisible, which follows
			// AutoScrollMode.
			RequestBringIntoView += (s, e) => e.Handled = true;
		}

		private void InitializeUI()
		{
			_elementHeader.IsTabStop = false;
			try
			{
				_elementHeader.Content = Header;
			}
			catch (Exception)
			{
				// the header element may still belong to another parent
				FrameworkElement headerElement = Header as FrameworkElement;
				if (headerElement != null)
				{
					FrameworkElementEx.RemoveFromParent(headerElement);
					_elementHeader.Content = Header;
				}
			}

			if (IsUIInitialized)
			{
				ResetExpandButton();

				if (_ensureVisible)
				{
					EnsureVisible();
					_ensureVisible = false;
				}

				// Falls back to HeaderPanel when the template has no HeaderPanelContainer.
				Grid headerContainer = _elementHeaderPanelContainer ?? _elementHeaderPanel;
				Action initEvents = () =>
				{
					_tapHelper = new C1TapHelper(headerContainer, true, false, true);
					_tapHelper.Tapped += OnTapped;
					_tapHelper.DoubleTapped += OnDoubleTapped;
					headerContainer.MouseEnter += HeaderContainer_MouseEnter;
					headerContainer.MouseLeave += HeaderContainer_MouseLeave;
					headerContainer.TouchLeave += HeaderContainer_TouchLeave;
				};

				// Handlers wired for a previously applied template are released and detached
				// before the new ones are wired.
				if (_unloadedHandler != null)
				{
					_unloadedHandler(this, null);
					Loaded -= _loadedHandler;
					Unloaded -= _unloadedHandler;
				}

				// If the template is applied after the item is already loaded, the Loaded event
				// has passed, so the handlers are wired immediately.
				if (IsLoaded)
				{
					initEvents();
				}

				_loadedHandler = (s, e) =>
				{
					initEvents();
					UpdateSelection();
					if (IsSelected)
					{
						HandleIsSelectedPropertyChanged();
					}
				};
				Loaded += _loadedHandler;

				// Header handlers are removed on Unloaded and added again on the next Loaded, so
				// an item moved out of the tree keeps no mouse or touch hooks.
				_unloadedHandler = (s, e) =>
				{
					headerContainer.MouseEnter -= HeaderContainer_MouseEnter;
					headerContainer.MouseLeave -= HeaderContainer_MouseLeave;
					headerContainer.TouchLeave -= HeaderContainer_TouchLeave;
					if (_tapHelper != null)
					{
						_tapHelper.FinalizeHelper();
					}
					_tapHelper = null;
				};
				Unloaded += _unloadedHandler;

				// Check box visibility is taken from the tree each time a template is applied.
				ShowCheckBox = TreeView != null && TreeView.ShowCheckboxes;

				if (_elementCheckBox != null)
				{
					_elementCheckBox.SetBinding(Control.HorizontalContentAlignmentProperty, BindingEx.From(new Binding(), this, x => x.HorizontalContentAlignment, null));
					_elementCheckBox.SetBinding(Control.VerticalContentAlignmentProperty, BindingEx.From(new Binding(), this, x => x.VerticalContentAlignment, null));
					_elementCheckBox.SetBinding(ToggleButton.IsCheckedProperty, this, "IsChecked", mode: BindingMode.Default);

					C1TreeView treeView = TreeView;
					if (treeView != null && treeView.SelectionMode == C1SelectionMode.None)
					{
						_elementCheckBox.IsEnabled = false;
					}
				}
			}

			ChangeVisualStateShowLines(false);
			UpdateCheckBoxState(false);

			// At design time, deferred properties are replayed from MeasureOverride instead.
			if (!ViewEx.IsDesignTime(this))
			{
				InvokeDeferredProperties();
			}
		}

		private void FinalizeUI()
		{
			if (_elementHeader != null)
			{
				_elementHeader.Content = null;
			}
		}

		/// <summary>
		/// Indicates whether the template parts of the item are available.
		/// </summary>
		private bool IsUIInitialized { get; set; }

		/// <summary>
		/// Indicates whether the item is in edit mode.
		/// </summary>
		internal bool IsEditing { get; private set; }

		/// <summary>
		/// Indicates whether the item is measuring to calculate initial dimensions.
		/// </summary>
		internal bool IsMeasuring { get; set; }

		/// <summary>
		/// Gets owner C1TreeView for the item.
		/// </summary>
		public C1TreeView TreeView
		{
			get
			{
				// Accessing this throws until the item is attached to a presenter tree whose root
				// is a C1TreeView. Every member that reads TreeView therefore throws on a detached
				// item.
				if (RootPresenter == null)
				{
					throw new InvalidOperationException("C1TreeViewItem must be initialized in order to perform this action");
				}
				if (RootPresenter is C1TreeView)
					return (C1TreeView)RootPresenter;
				else
					throw new InvalidOperationException("C1TreeViewItem must be descendant of a C1TreeView control");
			}
		}

		/// <summary>
		/// Gets parent for the item. 
		/// </summary>
		public C1TreeViewItem ParentItem
		{
			get
			{
				if (ParentPresenter == null)
				{
					throw new InvalidOperationException("C1TreeViewItem must be initialized in order to perform this action");
				}
				// Returns null for a top-level item, whose parent presenter is the tree itself. It
				// throws only when the item has no parent presenter at all.
				return ParentPresenter as C1TreeViewItem;
			}
		}

		/// <summary>
		/// Gets parent for the item. 
		/// </summary>
		[Obsolete("The Parent property overload is obsolete, use the ParentItem property instead.")]
		public C1TreeViewItem Parent
		{
			get { return ParentItem; }
		}

		/// <summary>
		/// Gets whether item has a <see cref="C1TreeViewPanel"/> for self item or not.
		/// </summary>
		/// <returns> True if not found, False if found.</returns>
		internal bool IsNullOfPanel()
		{
			return _panel == null;
		}

		/// <summary>
		/// Gets the <see cref="C1TreeViewPanel"/> for a <see cref="C1TreeViewItem"/>.
		/// </summary>
		protected internal C1TreeViewPanel Panel
		{
			get
			{
				// The lookup is lazy, and only a non-null result is cached, so it is retried until
				// a panel exists. Callers must handle null, which is also returned when the lookup
				// throws.
				if (this._panel == null)
				{
					try
					{
						this._panel = ItemsControlEx.GetItemsHost(this, true) as C1TreeViewPanel;
						if (_panel != null)
						{
							this.UpdateViewport();
						}
						return this._panel;
					}
					catch (Exception)
					{
						return null;
					}
				}
				else
				{
					return _panel;
				}
			}
		}

		/// <summary>
		/// Indicates whether the item container has been prepared.
		/// </summary>
		internal bool IsPrepared { get; set; }

		internal DataTemplate ActualEditTemplate
		{
			get
			{
				// The item's own template takes precedence over the tree-wide one.
				return this.EditTemplate ?? this.TreeView.EditTemplate;
			}
		}

		#region Events
		/// <summary>
		/// Occurs when the value of the <see cref="IsExpanded"/> property changes.
		/// </summary>
		[Obsolete("Use Expanding/Expanded and Collapsing/Collapsed events instead")]
		public event EventHandler<PropertyChangedEventArgs<bool>> IsExpandedChanged;

		/// <summary>
		/// Occurs when the item is expanding.
		/// </summary>
		public event EventHandler<SourcedEventArgs> Expanding;
		/// <summary>
		/// Occurs when the item is expanded.
		/// </summary>
		public event EventHandler<SourcedEventArgs> Expanded;
		/// <summary>
		/// Occurs when the item is collapsing.
		/// </summary>
		public event EventHandler<SourcedEventArgs> Collapsing;
		/// <summary>
		/// Occurs when the item is collapsed.
		/// </summary>
		public event EventHandler<SourcedEventArgs> Collapsed;

		/// <summary>
		/// Occurs when the item is clicked.
		/// </summary>
		public event EventHandler<SourcedEventArgs> Click;

		/// <summary>
		/// Raises the <see cref="Expanding"/> event.
		/// </summary>
		/// <param name="e">A <see cref="SourcedEventArgs"/> that contains the event data.</param>
		protected virtual void OnExpanding(SourcedEventArgs e)
		{
			if (Expanding != null)
			{
				// Item-level handlers run before the tree-level notification. The other On*
				// raisers below keep the same order.
				Expanding(this, e);
			}
			TreeView.OnItemExpanding(e);
		}

		/// <summary>
		/// Raises the <see cref="Expanded"/> event.
		/// </summary>
		/// <param name="e">A <see cref="SourcedEventArgs"/> that contains the event data.</param>
		protected virtual void OnExpanded(SourcedEventArgs e)
		{
			if (Expanded != null)
			{
				Expanded(this, e);
			}
			TreeView.OnItemExpanded(e);
		}

		/// <summary>
		/// Raises the <see cref="Collapsing"/> event.
		/// </summary>
		/// <param name="e">A <see cref="SourcedEventArgs"/> that contains the event data.</param>
		protected virtual void OnCollapsing(SourcedEventArgs e)
		{
			if (Collapsing != null)
			{
				Collapsing(this, e);
			}
			TreeView.OnItemCollapsing(e);
		}

		/// <summary>
		/// Raises the <see cref="Collapsed"/> event.
		/// </summary>
		/// <param name="e">A <see cref="SourcedEventArgs"/> that contains the event data.</param>
		protected virtual void OnCollapsed(SourcedEventArgs e)
		{
			if (Collapsed != null)
			{
				Collapsed(this, e);
			}
			TreeView.OnItemCollapsed(e);
		}

		/// <summary>
		/// Raises the <see cref="Click"/> event.
		/// </summary>
		/// <param name="e">A <see cref="SourcedEventArgs"/> that contains the event data.</param>
		protected virtual void OnClick(SourcedEventArgs e)
		{
			if (Click != null)
			{
				Click(this, e);
			}
			TreeView.OnItemClick(e);
		}

		/// <summary>
		/// Raises the <see cref="ItemCleared"/> event.
		/// </summary>
		/// <param name="e">A <see cref="ItemPreparedEventArgs"/> that contains the event data.</param>
		protected internal override void OnItemCleared(ItemPreparedEventArgs e)
		{
			base.OnItemCleared(e);
			TreeView.OnItemCleared(e);
		}

		/// <summary>
		/// Raises the <see cref="ItemPrepared"/> event.
		/// </summary>
		/// <param name="e">A <see cref="ItemPreparedEventArgs"/> that contains the event data.</param>
		protected internal override void OnItemPrepared(ItemPreparedEventArgs e)
		{
			base.OnItemPrepared(e);
			TreeView.OnItemPrepared(e);
		}
		#endregion

		/// <summary>
		/// Updates child items of the parent setting the checked property
		/// to false if that item is not the one triggering the update.
		/// </summary>
		/// <param name="parent"></param>
		/// <param name="checkedItem"></param>
		internal void UpdateChildren(C1TreeViewItem parent, C1TreeViewItem checkedItem)
		{
			// ToList takes a snapshot before any IsChecked is written. The recursion also runs
			// into checkedItem's own subtree, so its descendants are cleared as well; only
			// checkedItem itself keeps its value.
			foreach (C1TreeViewItem item in parent.ToList<C1TreeViewItem>())
			{
				if (!item.Equals(checkedItem))
				{
					item.IsChecked = false;
				}
				UpdateChildren(item, checkedItem);
			}
		}

		/// <summary>
		/// Runs on every Loaded. It re-pushes the stored IsChecked into the check box, gives
		/// realized children a checked state, and recomputes the parent. Tree and None modes are
		/// excluded because OnIsCheckedChanged handles them differently.
		/// </summary>
		private void UpdateSelection()
		{
			if (!IsUIInitialized || TreeView.SelectionMode == C1SelectionMode.Tree || TreeView.SelectionMode == C1SelectionMode.None)
			{
				return;
			}

			// update IsSelected
			HandleIsCheckedPropertyChanged();

			if (IsChecked == true)
			{
				foreach (object item in Items)
				{
					C1TreeViewItem container = (C1TreeViewItem)this.ItemContainerGenerator.ContainerFromItem(item);
					if (container != null)
					{
						try
						{
							container._parentCheckedChange = true;
							container.IsChecked = IsChecked;
						}
						finally
						{
							container._parentCheckedChange = false;
						}
					}
				}
			}

			// update parent checkbox if not disabled
			if (!_parentCheckedChange)
			{
				UpdateParentCheckState(this);
			}
		}

		/// <summary>
		/// Property changes made before the template exists are skipped by the handlers that check
		/// IsUIInitialized, so they are replayed here. An IsChecked of false is the default and
		/// needs no replay. Selection is not replayed while measuring for initial dimensions.
		/// </summary>
		private void InvokeDeferredProperties()
		{
			if (IsExpanded)
			{
				HandleIsExpandedPropertyChanged();
			}

			if (IsSelected && !IsMeasuring)
			{
				HandleIsSelectedPropertyChanged();
			}

			if (IsChecked == true || IsChecked == null)
			{
				HandleIsCheckedPropertyChanged();
			}
		}

		/// <summary>
		/// Determines if the specified item is (or is eligible to be) its own container.
		/// </summary>
		/// <returns>
		/// true if the item is (or is eligible to be) its own container; otherwise, false.
		/// </returns>
		/// <param name="item">The item to check.</param><filterpriority>2</filterpriority>
		protected override bool IsItemItsOwnContainerOverride(object item)
		{
			return (item is C1TreeViewItem);
		}

		/// <summary>
		/// Creates or identifies the element that is used to display the given item.
		/// </summary>
		/// <returns>
		/// The element that is used to display the given item.
		/// </returns>
		/// <filterpriority>2</filterpriority>
		protected override DependencyObject GetContainerForItemOverride()
		{
			return new C1TreeViewItem();
		}

		/// <summary>
		/// Undoes the effects of preparing the specified element to display the specified item.
		/// </summary>
		/// <param name="element">Element used to display the specified item.</param><param name="item">Specified item.</param><filterpriority>2</filterpriority>
		protected override void ClearContainerForItemOverride(DependencyObject element, object item)
		{
			base.ClearContainerForItemOverride(element, item);
			TreeView.UnregisterDragSource(element as C1TreeViewItem);

			if (element is C1TreeViewItem)
			{
				(element as C1TreeViewItem).IsPrepared = false;
			}
		}

		/// <summary>
		/// Prepares the specified element to display the specified item.
		/// </summary>
		/// <param name="element">Element used to display the specified item.</param><param name="item">Specified item.</param><filterpriority>2</filterpriority>
		protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
		{
			base.PrepareContainerForItemOverride(element, item);
            C1TreeViewItem container = element as C1TreeViewItem;

			TreeView.RegisterDragSource(container);

			// The child's items panel is created and the child is measured right away, so its
			// template and panel exist before the bindings and padding below are set.
			if (container.IsNullOfPanel())
			{
				TreeView.CreateItemsPanelTemplate(container);
				container.Measure(DesiredSize);
			}

			FrameworkElement fe = element as FrameworkElement;
			if (fe != null)
			{
				// These bindings forward the parent's brushes and line settings, so every level of
				// the subtree follows whatever is set on the root.
				fe.SetBinding(Control.ForegroundProperty, this, "Foreground", mode: BindingMode.Default);
				fe.SetBinding(SelectedBackgroundProperty, this, "SelectedBackground", mode: BindingMode.Default);
				fe.SetBinding(MouseOverBrushProperty, this, "MouseOverBrush", mode: BindingMode.Default);

				C1TreeViewItem treeViewItem = fe as C1TreeViewItem;
				if (treeViewItem != null)
				{
					treeViewItem.SetBinding(ShowLinesProperty, this, "ShowLines", mode: BindingMode.Default);
					treeViewItem.SetBinding(LineStrokeProperty, this, "LineStroke", mode: BindingMode.Default);
					treeViewItem.SetBinding(LineThicknessProperty, this, "LineThickness", mode: BindingMode.Default);
					treeViewItem.SetBinding(LineDashArrayProperty, this, "LineDashArray", mode: BindingMode.Default);

					// adjust header padding for items
					EnsurePadding(treeViewItem);

					// Update last and normal items position state
					treeViewItem.Position = (this.Items[this.Items.Count - 1] == item) ? ItemPosition.Last : ItemPosition.Normal;
					if (treeViewItem.Position == ItemPosition.Last &&
						this.Items.Count > 1 && this.TreeViewItemFromIndex(this.Items.Count - 2) != null)
					{
						this.TreeViewItemFromIndex(this.Items.Count - 2).Position = ItemPosition.Normal;
					}
				}
			}
		}

		/// <summary>
		/// Indentation is derived from the parent's padding and margin through the nested
		/// converters. The child's template is applied first so that its Background and LinePanel
		/// parts exist.
		/// </summary>
		internal void EnsurePadding(C1TreeViewItem childItem)
		{
			C1Border backgroundParent = this.GetTemplateChild("Background") as C1Border;
			if (backgroundParent != null)
			{
				childItem.ApplyTemplate();
				C1Border backgroundChild = childItem.GetTemplateChild("Background") as C1Border;
				backgroundChild.SetBinding(Control.PaddingProperty, backgroundParent, "Padding", mode: BindingMode.Default,
					                 converter: new NestedPaddingConverter() { Parent = backgroundParent });
			}

			C1TreeViewLinePanel linePanelParent = this.GetTemplateChild("LinePanel") as C1TreeViewLinePanel;
			if (linePanelParent != null)
			{
				childItem.ApplyTemplate(); 
				C1TreeViewLinePanel linePanelChild = childItem.GetTemplateChild("LinePanel") as C1TreeViewLinePanel;
				linePanelChild.SetBinding(FrameworkElement.MarginProperty, linePanelParent, "Margin", mode: BindingMode.Default,
					                    converter: new NestedMarginConverter() { Parent = linePanelParent });
			}
		}

		/// <summary>
		/// A top-level item has no parent to derive indentation from, so any nested bindings left
		/// from an earlier parent are removed.
		/// </summary>
		internal void UpdatePadding()
		{
			C1TreeViewItem parent = this.ParentItem;
			if (parent != null)
			{
				parent.EnsurePadding(this);
			}
			else
			{
				C1Border background = this.GetTemplateChild("Background") as C1Border;
				if (background != null)
				{
					BindingOperations.ClearBinding(background, Control.PaddingProperty);
				}
				C1TreeViewLinePanel linePanel = this.GetTemplateChild("LinePanel") as C1TreeViewLinePanel;
				if (linePanel != null)
				{
					BindingOperations.ClearBinding(linePanel, FrameworkElement.MarginProperty);
				}
			}
		}

		/// <summary>
		/// Provides handling for the <see cref="UIElement.MouseLeftButtonDown"/> event occuring on this element.
		/// </summary>
		/// <param name="e">Event arguments of the routed event.</param>
		protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
		{
			base.OnMouseLeftButtonDown(e);
			// Handled so that the press does not bubble to ancestor items, which would otherwise
			// react to a click on a nested item.
			e.Handled = true;
		}

		protected virtual void OnExpandButtonClick()
		{
			if (_elementExpandButton.IsChecked == true)
			{
				this.Expand();
			}
			else
			{
				this.Collapse();
			}
		}

		internal C1TreeViewItem Clone(C1TreeViewItem item)
		{
			if (item != null)
			{
				C1TreeViewItem newItem = new C1TreeViewItem();
				newItem = new C1TreeViewItem() { Header = item.Header, IsExpanded = item.IsExpanded };

				for (int i = 0; i < item.Items.Count; i++)
				{
					C1TreeViewItem child = Clone((C1TreeViewItem)item.Items[i]);
					newItem.Items.Add(child);
				}
				return newItem;
			}
			return null;
		}

        #region Events

        protected internal virtual void OnTapped(object sender, C1TappedEventArgs e)
		{
			UIElementEx.TryCaptureMouse(this);

			// Clicks on the expand button do not select. While editing or with selection disabled,
			// taps are ignored as well.
			if (e.OriginalSource == _elementExpandButton || e.OriginalEventArgs.OriginalSource == _elementExpandButton || IsEditing || TreeView.SelectionMode == C1SelectionMode.None)
			{
				return;
			}

			try
			{
				// Held true only for the duration of the selection change, so that EnsureVisible,
				// reached from it, skips scrolling when a context menu is about to open. The
				// finally block resets it even if selection throws.
				_isRightTapped = e.IsRightTapped;
				TreeView.HandleSelectionChanging(this, !IsSelected, e.IsShiftPressed, e.IsCtrlPressed);
			} 
			finally
			{
				_isRightTapped = false;
			}

			CreateSelectedLines();
			SourcedEventArgs args = new SourcedEventArgs() { Source = this };
			OnClick(args);

			// With ExpandOnClick, a single tap toggles the item. The double-tap handler therefore
			// toggles only when ExpandOnClick is off, so one gesture never toggles twice.
			if (TreeView.ExpandOnClick && this.HasItems)
			{
				IsExpanded = !IsExpanded;
			}
        }

		private void OnDoubleTapped(object sender, C1TappedEventArgs e)
		{
            // handle double tap expand toggling
            if (!TreeView.ExpandOnClick && HasItems)
            {
                IsExpanded = !IsExpanded;
            }
        }

		protected virtual void OnKeyDown(object sender, KeyEventArgs e)
		{
			TreeView.OnKeyDown(new C1KeyEventArgs(e));

			// set TextBox focus when not handled
			if (!e.Handled)
			{
				TreeView.SetSearchTextBoxFocus();
			}
		}

		void C1TreeViewItem_LostFocus(object sender, RoutedEventArgs e)
		{
			// Focus is read from the active window. Editing ends only when focus moves to an
			// element outside this item, including popups that belong to it.
			var activeWindow = Application.Current.Windows.OfType<Window>().SingleOrDefault(x => x.IsActive);
			var focusedElem = FocusManager.GetFocusedElement(activeWindow) as FrameworkElement;

			// avoid ending editing when something in the C1TreeViewItem is focused
			if (focusedElem != null && focusedElem != this 
				&& !focusedElem.GetParents(includePopup: true).Any(c => c == this)
				&& !focusedElem.GetParentsPopup().Contains(this))
			{
				FinishEditing(false);
			}
		}
		#endregion

		#region Override

		protected override void OnItemsChanged(NotifyCollectionChangedEventArgs e)
		{
			// Positions are recomputed before the base handler runs. For example, removing the
			// last of 3 items leaves 2, and the item at index 1 becomes Last.
			if (e.Action == NotifyCollectionChangedAction.Remove)
			{
				for (int i = 0; i < Items.Count; i++)
				{
					C1TreeViewItem item = this.TreeViewItemFromIndex(i);
					if (item != null)
					{
						item.Position = (i == Items.Count - 1) ? ItemPosition.Last : ItemPosition.Normal;
					}
				}
			}
			
			base.OnItemsChanged(e);

			// Any collection change clears the tree's selection once the template exists.
			if (!ViewEx.IsDesignTime(this) && IsUIInitialized)
				this.TreeView.ClearSelection();

			ResetExpandButton();

			if (e.NewItems != null)
			{
				foreach (var item in e.NewItems)
				{
					(item as C1HierarchicalPresenter)?.InitializePresenter(null, this);
				}
			}

			if (e.Action == NotifyCollectionChangedAction.Reset && IsUIInitialized)
			{
				TreeView.ClearSelection();
			}
		}

		protected override Size MeasureOverride(Size constraint)
		{
			if (ViewEx.IsDesignTime(this))
			{
				InvokeDeferredProperties();
			}

			if (Panel != null)
			{
				Panel.InvalidateMeasure();
			}
			LineAdjustment();

            // Padding is refreshed on measure only when neither check boxes nor lines are shown.
            if (!ShowCheckBox && !ShowLines)
            {
                UpdatePadding();
            }

            return base.MeasureOverride(constraint);
		}

		/// <summary>
		/// Shows the new header in the header element.
		/// </summary>
		protected override void OnHeaderChanged()
		{
			base.OnHeaderChanged();
			if (_elementHeader != null)
			{
				_elementHeader.Content = Header;
			}
		}

		internal Size GetHeaderSize()
		{
			if (_elementHeaderPanel == null)
			{
				return new Size(0, 0);
			}
			return _elementHeaderPanel.DesiredSize;
		}

		private void HeaderContainer_TouchLeave(object sender, TouchEventArgs e)
		{
			_elementMouseOverElement.Visibility = Visibility.Collapsed;
		}

		private void HeaderContainer_MouseLeave(object sender, MouseEventArgs e)
		{
			_elementMouseOverElement.Visibility = Visibility.Collapsed;
		}

		private void HeaderContainer_MouseEnter(object sender, MouseEventArgs e)
		{
			_elementMouseOverElement.Visibility = Visibility.Visible;
		}

		#endregion Override

		#region Common Item Property

		internal bool CanSelect
		{
			get
			{
				return this._elementHeader != null;
			}
		}

		/// <summary>
		/// Gets the control that represents the node header.
		/// </summary>
		protected ContentControl ElementHeader
		{
			get
			{
				return _elementHeader;
			}
		}

		internal void SetFocus()
		{
			this._elementHeader.Focus();
			this._elementHeader.MoveFocus(new TraversalRequest(FocusNavigationDirection.First));
		}

		/// <summary>
		/// Ensures that the item is visible and scrolled into view.
		/// </summary>
		public void EnsureVisible()
		{
			if (IsUIInitialized)
			{
				if (_isRightTapped && TreeView.ContextMenu != null)
				{
					 return;
				}

				// Focus is moved later through the dispatcher, so the header is focused after the
				// scroll and layout have run. When the header cannot take focus, the item itself
				// is focused instead.
				ScrollIntoView(TreeView.ScrollViewer, Bounds);

				Dispatcher.BeginInvoke(new Action(() =>
				{
					// Ensures FocusVisual is prepared for the textbox.
					if (_elementHeader.Focus())
					{
						_elementHeader.MoveFocus(new TraversalRequest(FocusNavigationDirection.First));
					}
					else
					{
						Focus();
					}
				}));
			}
			else
			{
				// Before the template exists, the request is remembered and carried out by
				// InitializeUI.
				_ensureVisible = true;
			}
		}

		private void ScrollIntoView(ScrollViewer sv, Rect rect)
		{
			if (TreeView.AutoScrollMode == AutoScrollMode.Both)
			{
				// Horizontal scrolling happens only in Both mode.
				if (sv.HorizontalOffset > rect.Left)
				{
					sv.ScrollToHorizontalOffset(rect.Left);
				}
				else if (sv.HorizontalOffset + sv.ViewportWidth < rect.Right)
				{
					sv.ScrollToHorizontalOffset(rect.Left);
				}
			}

			// Vertical scrolling keeps the header fully in view. For example, with an offset of
			// 100, a viewport of 200, and a header spanning 250 to 320, the view scrolls to 120 so
			// the header's bottom meets the viewport's bottom.
			if (TreeView.AutoScrollMode == AutoScrollMode.Both || TreeView.AutoScrollMode == AutoScrollMode.Vertical)
			{
				if (sv.VerticalOffset > rect.Top)
				{
					sv.ScrollToVerticalOffset(rect.Top);
				}
				else if (sv.VerticalOffset < rect.Bottom - sv.ViewportHeight)
				{
					sv.ScrollToVerticalOffset(rect.Bottom - sv.ViewportHeight);
				}
			}
		}

		#endregion Common Item Property

		#region Expand / Collapse
		/// <summary>
		/// Collapses the item.
		/// </summary>
		public void Collapse()
		{
			IsExpanded = false;
		}

		/// <summary>
		/// Expands the item.
		/// </summary>
		public void Expand()
		{
			IsExpanded = true;
		}

		private void HandleIsExpandedPropertyChanged()
		{
			if (IsUIInitialized)
			{
				SourcedEventArgs args = new SourcedEventArgs();
				args.Source = this;
				if (IsExpanded)
				{
					// Expanding and Collapsing are raised before the toggle state and the tree's
					// expanded registry change. Expanded and Collapsed are raised after both.
					OnExpanding(args);
				}
				else
				{
					OnCollapsing(args);
				}

				var ownerTreeView = this.TreeView;
				// Setting the toggle raises Checked or Unchecked, which calls Expand or Collapse
				// with the value IsExpanded already holds. The property system treats that as no
				// change, so this does not loop back.
				_elementExpandButton.IsChecked = IsExpanded;

				// Collapsing an ancestor of the selected item moves the selection to this item, so
				// the selection never stays on a hidden node.
				if (!IsExpanded && ownerTreeView.SelectedItem != null && this.IsAncestorOf(ownerTreeView.SelectedItem))
				{
					IsSelected = true;
				}

				if (IsExpanded)
				{
					ownerTreeView.RegisterExpandedItem(this);
					OnExpanded(args);
				}
				else
				{
					ownerTreeView.UnRegisterExpandedItem(this);
					OnCollapsed(args);
				}

				// The panel's scroll table is rebuilt only when there are children whose
				// visibility just changed.
				if (TreeView != null && Panel != null && !Items.IsEmpty)
				{
					Panel.UpdateScrollTable(this);
				}
			}
		}
		#endregion Expand / Collapse

		#region Selection

		private void HandleIsCheckedPropertyChanged()
		{
			if (IsUIInitialized && _elementCheckBox != null)
			{
				_elementCheckBox.IsChecked = IsChecked;
			}
		}

		private void UpdateParentCheckState(C1TreeViewItem item)
		{
			if (IsUIInitialized)
			{
				C1TreeViewItem parent = item.ParentItem;
				if (parent != null)
				{
					parent.IsChecked = GetCheckedState(parent);
				}
			}
		}

		/// <summary>
		/// Tri-state rule. All children checked gives true, all unchecked gives false, and anything
		/// else gives null. For example, 3 children with 2 checked and 1 unchecked give null. A
		/// child without a realized container counts as neither, so while any container is missing
		/// the result is null. An item with no children returns true, because 0 checked equals a
		/// count of 0.
		/// </summary>
		private bool? GetCheckedState(C1TreeViewItem item)
		{
			int checkedCount = 0;
			int uncheckedCount = 0;
			foreach (C1TreeViewItem child in item.GetTreeViewItems())
			{
				if (child != null)
				{
					if (child.IsChecked == true)
					{
						checkedCount++;
					}
					else if (child.IsChecked == false)
					{
						uncheckedCount++;
					}
				}
			}

			// Both counts are compared with Items.Count, not with the number of realized
			// containers, so a partly realized child list never yields a definite state.
			if (checkedCount == item.Items.Count)
			{
				return true;
			}
			if (uncheckedCount == item.Items.Count)
			{
				return false;
			}
			return null;
		}

		private void HandleIsSelectedPropertyChanged()
		{
			if (IsUIInitialized)
			{
				TreeView.HandleSelectionChange(this, IsSelected, KeyboardUtil.Ctrl, KeyboardUtil.Shift);
				if (!IsSelected)
				{
					// clean up the selected item lines
					Canvas lines = this.GetTemplateChild("SelectedItemLines") as Canvas;
					// Deselecting removes the ancestor guide lines drawn on selection.
					if (lines != null)
					{
						lines.Children.Clear();
					}
				}
				else
				{
					this.CreateSelectedLines();
				}

				ChangeVisualStateSelection(true);

				// Keyboard navigation sets _keyPressed so that selecting by key does not trigger
				// this scroll.
				if (!_keyPressed && IsSelected)
				{
					TreeView.ScrollToItem(this, true);
					TreeView.ScrollToItem(this, false);
				}
			}
		}

		internal void SetKeyPressed(bool keyPressed)
		{
			this._keyPressed = keyPressed;
		}

		/// <summary>
		/// One half-opaque guide line is drawn per ancestor, skipping the direct parent and
		/// stopping at the root-position ancestor. The line for the grandparent sits at left 30,
		/// the next ancestor's at 45, with 15 per level.
		/// </summary>
		private void CreateSelectedLines()
		{
			Canvas lines = this.GetTemplateChild("SelectedItemLines") as Canvas;
			C1TreeViewItem parent = this.ParentItem;
			int depth = 0;
			while (parent != null)
			{
				if (depth == 0)
				{
					depth++;
					parent = parent.ParentItem;
					continue;
				}

				if (parent.Position == ItemPosition.Root)
				{
					break;
				}

				var line = new C1TreeViewLine();

				var linePanel = this.GetTemplateChild("LinePanel") as C1TreeViewLinePanel;
				if (linePanel != null)
				{
					line.SetValue(FrameworkElement.StyleProperty, linePanel.LineStyle);
				}

				line.SetBinding(C1TreeViewLine.StrokeProperty, this, "LineStroke", mode: BindingMode.Default);
				line.SetBinding(C1TreeViewLine.StrokeThicknessProperty, this, "LineThickness", mode: BindingMode.Default);
				line.SetBinding(C1TreeViewLine.StrokeDashArrayProperty, this, "LineDashArray", mode: BindingMode.Default);

				line.SetValue(Canvas.TopProperty, 0.0);
				line.Opacity = 0.5;
				line.Height = _elementHeader.ActualHeight;
				line.SetValue(Canvas.LeftProperty, Convert.ToDouble(++depth * 15));
				lines.Children.Add(line);
				parent = parent.ParentItem;
			}
		}

		internal Rect Bounds
		{
			get
			{
				if (IsUIInitialized)
				{
					// Header rectangle in the tree panel's coordinates. It is an empty Rect until
					// a template is applied.
					Point p = _elementHeaderPanel.C1TransformToVisual(TreeView.Panel).Transform(new Point(0, 0));
					return new Rect(p.X, p.Y, _elementHeaderPanel.ActualWidth, _elementHeaderPanel.ActualHeight);
				}
				else
				{
					return default(Rect);
				}
			}
		}

		private void ResetExpandButton()
		{
			if (_elementExpandButton != null)
			{
				// Handlers are removed before being added, so repeated calls never stack them. The
				// button and its handlers exist only while there are children.
				_elementExpandButton.Checked -= ExpandButton_CheckedChanged;
				_elementExpandButton.Unchecked -= ExpandButton_CheckedChanged;

				if (Items != null && !Items.IsEmpty)
				{
					_elementExpandButton.Checked += ExpandButton_CheckedChanged;
					_elementExpandButton.Unchecked += ExpandButton_CheckedChanged;
					_elementExpandButton.Visibility = Visibility.Visible;
				}
				else
				{
					_elementExpandButton.Visibility = Visibility.Collapsed;
				}
			}
		}

		private void ExpandButton_CheckedChanged(object sender, RoutedEventArgs e)
		{
			OnExpandButtonClick();
		}
		#endregion Selection 

		#region EditMode
		/// <summary>
		/// The edit template replaces the header template. Editing goes through the parent's
		/// IEditableCollectionView when there is one and the item is not already being edited
		/// there; otherwise it goes through IEditableObject on the header.
		/// </summary>
		internal void StartEditing()
		{
			DataTemplate template = this.ActualEditTemplate;
			if (template != null)
			{
				object bindingSource = this.Header;

				_elementHeader.ContentTemplate = template;

				var itemsSource = this.ParentPresenter.ItemsSource as IEditableCollectionView;
				var editableItem = bindingSource as IEditableObject;

				// call editableCollection.EditItem if trees itemssource is IEditableCollectionView and its not already in Edit mode
				if (itemsSource != null && itemsSource.CurrentEditItem != bindingSource)
				{
					itemsSource.EditItem(bindingSource);
				}
				// else, edit as an editable item
				else if (editableItem != null)
				{
					editableItem.BeginEdit();
				}

				this.LostFocus += new RoutedEventHandler(C1TreeViewItem_LostFocus);

				// Deferred so that the edit template's controls are generated before focus is
				// moved into them.
				Dispatcher.BeginInvoke(new Action(ActivateEditor));

				this.IsEditing = true;
			}
		}

		internal void FinishEditing(bool cancel)
		{
			// Removed unconditionally, so a handler from an earlier edit is always detached.
			this.LostFocus -= new RoutedEventHandler(C1TreeViewItem_LostFocus);

			if (this.IsEditing)
			{
				// Focus is taken back before the edit template is removed, so keyboard focus is
				// not lost with the editor.
				if (_elementHeader.IsKeyboardFocusWithin) // Take focus back from the editor.
				{
					Focus();
				}

				object bindingSource = this.Header;

				var itemsSource = this.ParentPresenter.ItemsSource as IEditableCollectionView;
				var editableItem = bindingSource as IEditableObject;

				if (cancel)
				{
					// call editableCollection.CancelEdit if trees itemssource is IEditableCollectionView, the current edit item is in edit mode and can cancel
					if (itemsSource != null && itemsSource.CurrentEditItem == bindingSource && itemsSource.CanCancelEdit)
					{
						itemsSource.CancelEdit();
					}
					// else, call CancelEdit as an editable item
					else if (editableItem != null)
					{
						editableItem.CancelEdit();
					}
				}
				else
				{
					// call editableCollection.CommitEdit if trees itemssource is IEditableCollectionView and the current edit item is in edit mode
					if (itemsSource != null && itemsSource.CurrentEditItem == bindingSource)
					{
						itemsSource.CommitEdit();
					}
					// else, call EndEdit as an editable item
					else if (editableItem != null)
					{
						editableItem.EndEdit();
					}
				}

				// Restores the normal header template after commit or cancel.
				_elementHeader.ContentTemplate = HeaderTemplate;
				this.IsEditing = false;
			}
		}

		/// <summary>
		/// Focuses the first control in the header, in depth-first order, and selects all the text
		/// of the first TextBox.
		/// </summary>
		private void ActivateEditor()
		{
			if (this.ActualEditTemplate != null)
			{
				Control control = this.GetChildrenOfType<Control>(this._elementHeader).FirstOrDefault();
				if (control != null)
				{
					control.Focus();
					TextBox tb = this.GetChildrenOfType<TextBox>(this._elementHeader).FirstOrDefault();
					if (tb != null)
					{
						tb.SelectAll();
					}
				}
			}
		}

		/// <summary>
		/// Lazy depth-first walk in pre-order: each child is yielded before its own descendants.
		/// </summary>
		private IEnumerable<T> GetChildrenOfType<T>(DependencyObject e) where T : DependencyObject
		{
			if (e != null)
			{
				for (int i = 0; i < VisualTreeHelper.GetChildrenCount(e); i++)
				{
					var child = VisualTreeHelper.GetChild(e, i);
					if (child != null && child is T)
						yield return (T)child;

					foreach (var item in GetChildrenOfType<T>(child))
						yield return item;
				}
			}
		}

		/// <summary>
		/// An entry is null for any item whose container has not been generated, and callers must
		/// allow for that.
		/// </summary>
		internal IEnumerable<C1TreeViewItem> GetTreeViewItems()
		{
			IList<C1TreeViewItem> items = new List<C1TreeViewItem>();
			if (!this.Items.IsEmpty)
			{
				for (int i = 0; i < Items.Count; i++)
				{
					items.Add((C1TreeViewItem)GetContainer(this.Items[i]));
				}
			}
			return items;
		}

		#endregion

		#region Navigation

		/// <summary>
		/// Gets the node index of the current item.
		/// </summary>
		public int Index
		{
			get
			{
				// Position among the sibling containers. It is -1 when this item is not among
				// them.
				var containers = GetParentContainers<C1TreeViewItem>();
				return containers.IndexOf(this);
			}
		}

		/// <summary>
		/// Pre-order successor. When visible is true, collapsed children, disabled nodes and
		/// non-visible nodes are skipped; when visible is false, only disabled nodes are skipped.
		/// An unrealized container is returned as null instead of being skipped.
		/// </summary>
		private C1TreeViewItem GetNextNode(bool visible)
		{
			C1TreeViewItem node = null;
			if ((!visible || IsExpanded) && !this.Items.IsEmpty)
			{
				node = (C1TreeViewItem)GetContainer(this.Items[0]);
				if (node == null || (node.IsEnabled && (node.Visibility == Visibility.Visible || !visible)))
				{
					return node;
				}
				else
				{
					return node.GetNextNode(visible);
				}
			}

			var items = ParentCollection;
			int idx = Index + 1;

			if (idx < items.Count)
			{
				node = (C1TreeViewItem)ParentPresenter.GetContainer(items[idx]);
				if (node == null || (node.IsEnabled && (node.Visibility == Visibility.Visible || !visible)))
				{
					return node;
				}
				else
				{
					return node.GetNextNode(visible);
				}
			}

			// Past the last sibling, the walk climbs to the first ancestor that still has a next
			// sibling.
			for (var owner = ParentItem; owner != null; owner = owner.ParentItem)
			{
				items = owner.ParentCollection;
				idx = owner.Index + 1;
				if (idx < items.Count)
				{
					node = (C1TreeViewItem)owner.ParentPresenter.GetContainer(items[idx]);
					if (node == null || (node.IsEnabled && (node.Visibility == Visibility.Visible || !visible)))
					{
						return node;
					}
					else
					{
						return node.GetNextNode(visible);
					}
				}
			}

			return null;
		}

		private C1TreeViewItem GetPrevNode(bool visible)
		{
			C1TreeViewItem node = null;
			int idx = this.Index;
			// The first child's predecessor is its parent item.
			if (idx <= 0)
			{
				node = this.ParentItem;
				if (node == null || (node.IsEnabled && (node.Visibility == Visibility.Visible || !visible)))
				{
					return node;
				}
				else
				{
					return node.GetPrevNode(visible);
				}
			}

			// The predecessor is the deepest last descendant of the previous sibling. It is found
			// by walking forward from that sibling's first child until this item is reached.
			node = (C1TreeViewItem)ParentPresenter.GetContainer(ParentCollection[idx - 1]);
			if (node != null && (!visible || node.IsExpanded) && !node.Items.IsEmpty)
			{
				for (C1TreeViewItem child = (C1TreeViewItem)node.GetContainer(node.Items[0]); child != this; child = child.GetNextNode(visible))
				{
					node = child;
					if (node == null)
						break;
				}
			}

			if (node == null || (node.IsEnabled && (node.Visibility == Visibility.Visible || !visible)))
			{
				return node;
			}
			else
			{
				return node.GetPrevNode(visible);
			}
		}

		/// <summary>
		/// Gets the next node.
		/// </summary>
		public C1TreeViewItem NextNode
		{
			get
			{
				return GetNextNode(false);
			}
		}

		/// <summary>
		/// Gets the next visible node.
		/// </summary>
		public C1TreeViewItem NextVisibleNode
		{
			get
			{
				return GetNextNode(true);
			}
		}

		/// <summary>
		/// Gets the previous node.
		/// </summary>
		public C1TreeViewItem PrevNode
		{
			get
			{
				return GetPrevNode(false);
			}
		}

		/// <summary>
		/// Gets the previous visible node.
		/// </summary>
		public C1TreeViewItem PrevVisibleNode
		{
			get
			{
				return GetPrevNode(true);
			}
		}

		/// <summary>
		/// Gets the tree's first node.
		/// </summary>
		public C1TreeViewItem FirstNode
		{
			get
			{
				if (this.Items.IsEmpty)
				{
					return null;
				}
				C1TreeViewItem firstChildItem = (C1TreeViewItem)GetContainer(this.Items[0]);
				if (firstChildItem == null)
				{
					// When the first child has no generated container, the item falls back to the
					// panel's own container lookup. LastNode below does the same.
					C1TreeViewPanel panel = this.Panel;
					if (panel == null)
						return null;

					firstChildItem = panel.ContainerFromIndex(0);
				}
				return firstChildItem;
			}
		}

		/// <summary>
		/// Gets the tree's last node.
		/// </summary>
		public C1TreeViewItem LastNode
		{
			get
			{
				if (this.Items.IsEmpty)
				{
					return null;
				}

				C1TreeViewItem lastChildItem = (C1TreeViewItem)GetContainer(this.Items[this.Items.Count - 1]);

				if (lastChildItem == null)
				{
					var panel = this.Panel;

					if (panel == null)
						return null;

					lastChildItem = panel.ContainerFromIndex(this.Items.Count - 1);
				}

				return lastChildItem;
			}
		}
		#endregion Navigation

		#region Helpers
		private C1TreeViewItem TreeViewItemFromItem(object item)
		{
			// An item that is its own container is returned directly, without the generator.
			C1TreeViewItem tvi = item as C1TreeViewItem;
			if (tvi != null)
				return tvi;

			return (C1TreeViewItem)ItemContainerGenerator.ContainerFromItem(item);
		}

		private C1TreeViewItem TreeViewItemFromIndex(int index)
		{
			if (index >= this.Items.Count || index < 0)
				return null;

			return TreeViewItemFromItem(Items[index]);
		}

		private int IndexFromTreeViewItem(C1TreeViewItem item)
		{
			if (item == null)
				return -1;

			// A direct entry in Items is tried first, then the generator's container index.
			int idx = Items.IndexOf(item);

			if (idx != -1)
				return idx;

			return ItemContainerGenerator.IndexFromContainer(item);
		}
		#endregion Helpers

		#region Lines

		internal bool ShowLines
		{
			get
			{
				return (bool)GetValue(ShowLinesProperty);
			}
			set
			{
				SetValue(ShowLinesProperty, value);
			}
		}

		static void ShowLinesChanged(DependencyObject d, DependencyPropertyChangedEventArgs args)
		{
			(d as C1TreeViewItem).ChangeVisualStateShowLines(true);
		}

		internal ItemPosition Position
		{
			get
			{
				return (ItemPosition)GetValue(PositionProperty);
			}
			set
			{
				SetValue(PositionProperty, value);
			}
		}

		static void IsLastItemChanged(DependencyObject d, DependencyPropertyChangedEventArgs args)
		{
			C1TreeViewItem item = d as C1TreeViewItem;
			item.ChangeVisualStateItemLine(true, item.ShowLines);
		}

		/// <summary>
		/// Invokes the Show/Hide VisualState.
		/// </summary>
		/// <param name="useTransitions">When true, use transitions.</param>
		protected void ChangeVisualStateShowLines(bool useTransitions)
		{
			if (ShowLines)
			{
				VisualStateManagerEx.GoToState(this, "ShowLines", useTransitions);
				ChangeVisualStateItemLine(false, true);
			}
			else
			{
				VisualStateManagerEx.GoToState(this, "HideLines", useTransitions);
			}
		}

		/// <summary>
		/// Invokes the State Display State.
		/// </summary>
		/// <param name="useTransitions">When true, use transitions.</param>
		/// <param name="showLines">When true, shows lines.</param>
		protected void ChangeVisualStateItemLine(bool useTransitions, bool showLines)
		{
			if (showLines && IsUIInitialized)
			{
				// ShowNormalItemLine is always entered first. Exclusive, Root and Last then add
				// their own state, while Normal uses only this one.
				VisualStateManagerEx.GoToState(this, "ShowNormalItemLine", useTransitions);

				switch (Position)
				{
					case ItemPosition.Exclusive:
						VisualStateManagerEx.GoToState(this, "ShowExclusiveItemLine", useTransitions);
						break;

					case ItemPosition.Root:
						VisualStateManagerEx.GoToState(this, "ShowRootItemLine", useTransitions);
						break;

					case ItemPosition.Last:
						VisualStateManagerEx.GoToState(this, "ShowLastItemLine", useTransitions);
						break;

					default:
						break;
				}
			}
		}
		#endregion Lines

		/// <summary>
		/// Invokes the display state for checkbox.
		/// </summary>
		/// <param name="useTransition"></param>
		internal void UpdateCheckBoxState(bool useTransition = false)
		{
			if (ShowCheckBox)
			{
				VisualStateManagerEx.GoToState(this, "Show", useTransition);
			}
			else
			{
				VisualStateManagerEx.GoToState(this, "Hide", useTransition);
			}
		}

		/// <summary>
		/// Invokes the Show/Hide VisualState.
		/// </summary>
		/// <param name="useTransitions">When true, use transitions.</param>
		internal void ChangeVisualStateSelection(bool useTransitions = false)
		{
			if (IsSelected)
			{
				VisualStateManagerEx.GoToState(this, "Selected", useTransitions);
			}
			else if (!IsSelected)
			{
				VisualStateManagerEx.GoToState(this, "Unselected", useTransitions);
			}
		}

		/// <summary>
		/// Brings the item at a specific index into view.
		/// </summary>
		/// <param name="index">Index of the item.</param>
		internal void BringIndexIntoView(int index)
		{
			// Out-of-range indexes and an item with no panel are ignored.
			if (index > -1 && index < Items.Count && Panel != null)
			{
				Panel.BringIntoView(index);
			}
		}

		/// <summary>
		/// Measures an item's size.
		/// </summary>
		/// <param name="availableHeight">Available height.</param>
		/// <param name="defaultItemHeight">Default height of the item.</param>
		/// <param name="isOutofView">When true, is out of view.</param>
		/// <returns>Size of the item.</returns>
		internal double MeasureItem(double availableHeight, double defaultItemHeight, ref bool isOutofView)
		{
			double itemSize = defaultItemHeight;
			if (IsExpanded)
			{
				for (int i = this.Items.Count - 1; i >= 0; i--)
				{
					if (this.Panel == null)
					{
						this.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
					}
					C1TreeViewItem child = Panel.ContainerFromIndex(i);
					itemSize += child.MeasureItem(availableHeight, defaultItemHeight, ref isOutofView);
					availableHeight -= itemSize;
					if (availableHeight < 0)
					{
						isOutofView = true;
						break;
					}
				}
			}
			return itemSize;
		}

		/// <summary>
		/// Updates panel viewport.
		/// </summary>
		internal void UpdateViewport()
		{
			// Only a panel that is already cached is invalidated. The check avoids triggering the
			// lazy lookup in Panel.
			if (this._panel != null)
			{
				Panel.InvalidateMeasure();
			}
		}

		/// <summary>
		/// Updates line path based on item position.
		/// </summary>
		internal void LineAdjustment()
		{
			if (!ShowLines)
			{
				return;
			}

			if (this._elementLine == null)
			{
				_elementLine = this.GetTemplateChild("ItemLine") as C1TreeViewLine;
			}

			if (this._elementLine == null)
			{
				return;
			}

			_elementLine.ApplyTemplate();

			Path p = _elementLine.Path as Path;
			if (p != null)
			{
				// Line height is the largest of the header's desired height, 25, and the header
				// panel's set and actual heights. For example, a header desired at 20 with an
				// actual height of 22 gives 25, so the horizontal stub is drawn at 12.5.
				double minSize = 25;
				List<double> sizes = new List<double>();
				sizes.Add(_elementHeader.DesiredSize.Height);
				sizes.Add(minSize);
				sizes.Add(this._elementHeaderPanel.Height);
				sizes.Add(this._elementHeaderPanel.ActualHeight);
				double height = sizes.Max();

				switch (Position)
				{
					// Item is only visible item
					case ItemPosition.Exclusive:
						p.Height = this._elementLine.Height = height;
						// An exclusive item has no vertical run from 0 to 0, only the horizontal
						// stub at mid-height.
						p.Data = LineData(0, 0, height * 0.5, height * 0.5);
						break;

					// Item is at the root of the tree and has child items
					case ItemPosition.Root:
						p.Height = this._elementLine.Height = height;
						// A root item's vertical run goes from the bottom edge up to mid-height,
						// pointing only toward its children.
						p.Data = LineData(height, height * 0.5, height * 0.5, height * 0.5);
						break;

					// Item is last child in its level
					case ItemPosition.Last:
						p.Height = this._elementLine.Height = height;
						// The last child's vertical run stops at mid-height, so no line continues
						// to a following sibling.
						p.Data = LineData(0, height * 0.5, height * 0.5, height * 0.5);
						break;

					default:
						p.Height = this._elementLine.Height = height;
						// A normal item's vertical run spans the whole height, passing on to the
						// next sibling.
						p.Data = LineData(0, height, height * 0.5, height * 0.5);
						break;
				}
			}
		}

		/// <summary>
		/// The first figure is a vertical run at x lineX (6.5) from verticalStartY to verticalEndY.
		/// The second is a horizontal stub at y stubEndY starting at x lineX and ending at x stubEndX
		/// (15).
		/// </summary>
		private PathGeometry LineData(double verticalStartY, double verticalEndY, double stubStartY, double stubEndY)
		{
			double lineX = 6.5;
			double stubEndX = 15;
			PathGeometry geomFill = new PathGeometry();
			geomFill.Figures = new PathFigureCollection()
							{
								new PathFigure()
								{
									StartPoint = new Point(lineX, verticalStartY),
									Segments = new PathSegmentCollection()
									{
										new PolyLineSegment()
										{
											Points = new PointCollection() { new Point(lineX, verticalEndY) }
										}
									}
								},

								new PathFigure()
								{
									StartPoint = new Point(lineX, stubStartY),
									Segments = new PathSegmentCollection()
									{
										new PolyLineSegment()
										{
											Points = new PointCollection() { new Point(stubEndX, stubEndY) }
										}
									}
								}
							};
			return geomFill;
		}

		#region Properties

		/// <summary>
		/// Gets or sets the checked state of the item.
		/// </summary>
		public bool? IsChecked
		{
			get
			{
				return (bool?)GetValue(IsCheckedProperty);
			}
			set
			{
				SetValue(IsCheckedProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="IsChecked"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty IsCheckedProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, bool?>("IsChecked", false,
					fOnChanged: (C1TreeViewItem c, bool? o, bool? n) => c.OnIsCheckedChanged());

		private void OnIsCheckedChanged()
		{
			if (IsUIInitialized)
			{
				// With selection disabled, the visible check box is forced to unchecked. The
				// IsChecked property itself keeps the value that was set.
				if (TreeView.SelectionMode == C1SelectionMode.None)
				{
					_elementCheckBox.IsChecked = false;
					return;
				}

				// In Tree mode checking is exclusive. Checking one item asks the tree to clear the
				// others, and the method returns before any downward propagation, so children keep
				// their own state.
				if (TreeView.SelectionMode == C1SelectionMode.Tree)
				{
					if (IsChecked == true)
					{
						TreeView.UncheckAll(this);
					}
					if (!_parentCheckedChange)
					{
						UpdateParentCheckState(this);
					}
					return;
				}
			}

			// Before the template is applied, execution reaches this point even in Tree or None
			// mode. The check box update and the parent update both do nothing without UI, but
			// realized children still receive the state.
			HandleIsCheckedPropertyChanged();

			// propagate a definite state to the child items
			if (IsChecked.HasValue)
			{
				foreach (object item in Items)
				{
					C1TreeViewItem container = (C1TreeViewItem)ItemContainerGenerator.ContainerFromItem(item);
					if (container != null)
					{
						try
						{
							// The flag makes the child's own change handler skip
							// UpdateParentCheckState. Otherwise the parent would be recomputed
							// once per child while its children are only partly updated.
							container._parentCheckedChange = true;
							container.IsChecked = IsChecked;
						}
						finally
						{
							// Reset in finally so that an exception in a change handler cannot
							// leave the child permanently unable to update its parent.
							container._parentCheckedChange = false;
						}
					}
				}
			}

			// Only a change that did not come from the parent recomputes the parent. This is what
			// carries a user click upward through every ancestor, one level per recursion.
			if (!_parentCheckedChange)
			{
				UpdateParentCheckState(this);
			}
		}

		/// <summary>
		/// When true, show the item's checkbox.
		/// </summary>
		public bool ShowCheckBox
		{
			get
			{
				return (bool)GetValue(ShowCheckBoxProperty);
			}

			set
			{
				SetValue(ShowCheckBoxProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="ShowCheckBox"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty ShowCheckBoxProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, bool>("ShowCheckBox", false,
					fOnChanged: (C1TreeViewItem c, bool o, bool n) => c.OnShowCheckBoxChanged());

		private void OnShowCheckBoxChanged()
		{
			UpdateCheckBoxState(true);
		}

		/// <summary>
		/// Gets or sets the alignment of the item's text content.
		/// </summary>
		public TextAlignment TextAlignment
		{
			get
			{
				return (TextAlignment)GetValue(TextAlignmentProperty);
			}
			set
			{
				SetValue(TextAlignmentProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="TextAlignment"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty TextAlignmentProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, TextAlignment>("TextAlignment", TextAlignment.Left,
					fOnChanged: (C1TreeViewItem c, TextAlignment o, TextAlignment n) => { });

		/// <summary>
		/// Gets or sets decorations that are added to the text of the <see cref="C1TreeViewItem"/>. 
		/// </summary>
		public TextDecorationCollection TextDecorations
		{
			get
			{
				return (TextDecorationCollection)GetValue(TextDecorationsProperty);
			}
			set
			{
				SetValue(TextDecorationsProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="TextDecorations"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty TextDecorationsProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, TextDecorationCollection>("TextDecorations", null,
					fOnChanged: (C1TreeViewItem c, TextDecorationCollection o, TextDecorationCollection n) => { });

		/// <summary>
		/// Gets or sets text wrapping.
		/// </summary>
		public TextWrapping TextWrapping
		{
			get
			{
				return (TextWrapping)GetValue(TextWrappingProperty);
			}
			set
			{
				SetValue(TextWrappingProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="TextWrapping"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty TextWrappingProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, TextWrapping>("TextWrapping", TextWrapping.WrapWithOverflow,
					fOnChanged: (C1TreeViewItem c, TextWrapping o, TextWrapping n) => { });

		/// <summary>
		/// Gets or sets a value that indicates whether this item is selected. 
		/// </summary>
		public bool IsSelected
		{
			get { return (bool)GetValue(IsSelectedProperty); }
			set { SetValue(IsSelectedProperty, value); }
		}

		/// <summary>
		/// Identifies the <see cref="IsSelected"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty IsSelectedProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, bool>("IsSelected", false,
					fOnChanged: (c, o, n) => c.OnIsSelectedChanged());


		private void OnIsSelectedChanged()
		{
			HandleIsSelectedPropertyChanged();
			ChangeVisualStateSelection(true);
		}

		/// <summary>
		/// Gets or sets a value indicating whether the item's child items should be displayed.
		/// </summary>
		public bool IsExpanded
		{
			get { return (bool)GetValue(IsExpandedProperty); }
			set { SetValue(IsExpandedProperty, value); }
		}

		/// <summary>
		/// Identifies the <see cref="IsExpanded"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty IsExpandedProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, bool>("IsExpanded", false,
					fOnChanged: (c, o, n) => c.OnIsExpandedChanged(o, n));

		private void OnIsExpandedChanged(bool oldValue, bool newValue)
		{
			// The obsolete event is raised before any Expanding or Collapsing notification.
			if (IsExpandedChanged != null)
			{
				IsExpandedChanged(this, new PropertyChangedEventArgs<bool>()
				{
					OldValue = oldValue,
					NewValue = newValue
				});
			}
			HandleIsExpandedPropertyChanged();
			ChangeVisualStateExpandedStates(true);
		}

		/// <summary>
		/// Gets or sets the DataTemplate used for editing.
		/// </summary>
		public DataTemplate EditTemplate
		{
			get
			{
				return (DataTemplate)GetValue(EditTemplateProperty);
			}
			set
			{
				SetValue(EditTemplateProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="EditTemplate"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty EditTemplateProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, DataTemplate>("EditTemplate", null,
					fOnChanged: (C1TreeViewItem c, DataTemplate o, DataTemplate n) => { });

		/// <summary>
		/// Gets or sets the thickness of the line.
		/// </summary>
		public double LineThickness
		{
			get
			{
				return (double)GetValue(LineThicknessProperty);
			}
			set
			{
				SetValue(LineThicknessProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="LineThickness"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty LineThicknessProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, double>("LineThickness", 0.0,
					fOnChanged: (C1TreeViewItem c, double o, double n) => { });

		/// <summary>
		/// Gets or sets a brush to paint the line.
		/// </summary>
		public Brush LineStroke
		{
			get
			{
				return (Brush)GetValue(LineStrokeProperty);
			}
			set
			{
				SetValue(LineStrokeProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="LineStroke"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty LineStrokeProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, Brush>("LineStroke", new SolidColorBrush(Colors.Black),
					fOnChanged: (C1TreeViewItem c, Brush o, Brush n) => { });

		/// <summary>
		/// Gets or sets the DashArray of the line.
		/// </summary>
		public DoubleCollection LineDashArray
		{
			get
			{
				return (DoubleCollection)GetValue(LineDashArrayProperty);
			}
			set
			{
				SetValue(LineDashArrayProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="LineDashArray"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty LineDashArrayProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, DoubleCollection>("LineDashArray", null,
					fOnChanged: (C1TreeViewItem c, DoubleCollection o, DoubleCollection n) => { });

		/// <summary>
		/// Gets or sets the brush to use when hovering over an item in the tree.
		/// </summary>
		public Brush MouseOverBrush
		{
			get
			{
				return (Brush)GetValue(MouseOverBrushProperty);
			}
			set
			{
				SetValue(MouseOverBrushProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="MouseOverBrush"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty MouseOverBrushProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, Brush>("MouseOverBrush", null,
					fOnChanged: (C1TreeViewItem c, Brush o, Brush n) => { });

		/// <summary>
		/// Gets or sets the brush to use when the item is in a selected state.
		/// </summary>
		public Brush SelectedBackground
		{
			get
			{
				return (Brush)GetValue(SelectedBackgroundProperty);
			}
			set
			{
				SetValue(SelectedBackgroundProperty, value);
			}
		}

		/// <summary>
		/// Identifies the <see cref="SelectedBackground"/> dependency property.
		/// </summary>
		public static readonly DependencyProperty SelectedBackgroundProperty =
			DependencyPropertyEx.Register<C1TreeViewItem, Brush>("SelectedBackground", null,
					fOnChanged: (C1TreeViewItem c, Brush o, Brush n) => { });

		#endregion

		#region Display States

		/// <summary>
		/// Invokes the Expanded or Collapsed VisualState.
		/// </summary>
		/// <param name="useTransitions">When true, use transitions.</param>
		protected void ChangeVisualStateExpandedStates(bool useTransitions)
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

		#endregion
	}
}
