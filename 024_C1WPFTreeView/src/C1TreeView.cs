namespace C1.WPF.TreeView
{
	using C1.WPF.Core;
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Input;

	/// <summary>
	/// Represents a control that displays hierarchical data as a tree of <see cref="C1TreeViewItem"/>
	/// nodes: selection, check boxes, expansion, keyboard navigation, auto search, editing and drag
	/// and drop of nodes. Items are laid out by virtualizing <see cref="C1TreeViewPanel"/>s.
	/// </summary>
	[TemplatePart(Name = "ScrollViewer", Type = typeof(ScrollViewer))]
	[TemplatePart(Name = "SearchTextBox", Type = typeof(TextBox))]
	public class C1TreeView : C1HierarchicalPresenter
	{
		private static readonly ItemsPanelTemplate PanelTemplate = CreatePanelTemplate();

		private readonly List<C1TreeViewItem> _selectedItems = new List<C1TreeViewItem>();
		private readonly List<C1TreeViewItem> _expandedItems = new List<C1TreeViewItem>();
		private C1TreeViewPanel _panel;
		private ScrollViewer _scrollViewer;
		private TextBox _searchTextBox;
		private C1TreeViewItem _anchorItem;
		private Point? _dragStart;

		static C1TreeView()
		{
			DefaultStyleKeyProperty.OverrideMetadata(typeof(C1TreeView), new FrameworkPropertyMetadata(typeof(C1TreeView)));
			ItemsPanelProperty.OverrideMetadata(typeof(C1TreeView), new FrameworkPropertyMetadata(PanelTemplate));
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="C1TreeView"/> class.
		/// </summary>
		public C1TreeView()
		{
			C1.Util.Licensing.LicenseHelper.Validate(typeof(C1TreeView), this);
		}

		private static ItemsPanelTemplate CreatePanelTemplate()
		{
			var template = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(C1TreeViewPanel)));
			template.Seal();
			return template;
		}

		#region Events
		/// <summary>Occurs before the selection changes; a handler may cancel it.</summary>
		public event SelectionChangingEventHandler SelectionChanging;
		/// <summary>Occurs after items were selected or unselected.</summary>
		public event SelectionChangedEventHandler SelectionChanged;
		/// <summary>Occurs when the auto search text changes.</summary>
		public event EventHandler<AutoSearchBufferChangedEventArgs> AutoSearchBufferChanged;
		/// <summary>Occurs when an item of the tree is expanding.</summary>
		public event EventHandler<SourcedEventArgs> ItemExpanding;
		/// <summary>Occurs when an item of the tree is expanded.</summary>
		public event EventHandler<SourcedEventArgs> ItemExpanded;
		/// <summary>Occurs when an item of the tree is collapsing.</summary>
		public event EventHandler<SourcedEventArgs> ItemCollapsing;
		/// <summary>Occurs when an item of the tree is collapsed.</summary>
		public event EventHandler<SourcedEventArgs> ItemCollapsed;
		/// <summary>Occurs when an item of the tree is clicked.</summary>
		public event EventHandler<SourcedEventArgs> ItemClick;

		internal void OnItemExpanding(SourcedEventArgs e) => ItemExpanding?.Invoke(this, e);
		internal void OnItemExpanded(SourcedEventArgs e) => ItemExpanded?.Invoke(this, e);
		internal void OnItemCollapsing(SourcedEventArgs e) => ItemCollapsing?.Invoke(this, e);
		internal void OnItemCollapsed(SourcedEventArgs e) => ItemCollapsed?.Invoke(this, e);
		internal void OnItemClick(SourcedEventArgs e) => ItemClick?.Invoke(this, e);
		#endregion

		#region Properties
		/// <summary>Identifies the <see cref="SelectionMode"/> dependency property.</summary>
		public static readonly DependencyProperty SelectionModeProperty =
			DependencyPropertyEx.Register<C1TreeView, C1SelectionMode>("SelectionMode", C1SelectionMode.Single);

		/// <summary>Gets or sets how items are selected and checked.</summary>
		public C1SelectionMode SelectionMode
		{
			get { return (C1SelectionMode)GetValue(SelectionModeProperty); }
			set { SetValue(SelectionModeProperty, value); }
		}

		/// <summary>Identifies the <see cref="ExpandMode"/> dependency property.</summary>
		public static readonly DependencyProperty ExpandModeProperty =
			DependencyPropertyEx.Register<C1TreeView, TreeViewExpandMode>("ExpandMode", TreeViewExpandMode.Multiple);

		/// <summary>Gets or sets whether one node or any number of nodes can be expanded.</summary>
		public TreeViewExpandMode ExpandMode
		{
			get { return (TreeViewExpandMode)GetValue(ExpandModeProperty); }
			set { SetValue(ExpandModeProperty, value); }
		}

		/// <summary>Identifies the <see cref="AutoScrollMode"/> dependency property.</summary>
		public static readonly DependencyProperty AutoScrollModeProperty =
			DependencyPropertyEx.Register<C1TreeView, AutoScrollMode>("AutoScrollMode", AutoScrollMode.Vertical);

		/// <summary>Gets or sets the directions in which the tree scrolls to show a selected item.</summary>
		public AutoScrollMode AutoScrollMode
		{
			get { return (AutoScrollMode)GetValue(AutoScrollModeProperty); }
			set { SetValue(AutoScrollModeProperty, value); }
		}

		/// <summary>Identifies the <see cref="ExpandOnClick"/> dependency property.</summary>
		public static readonly DependencyProperty ExpandOnClickProperty =
			DependencyPropertyEx.Register<C1TreeView, bool>("ExpandOnClick", false);

		/// <summary>Gets or sets whether a click toggles an item; otherwise a double click does.</summary>
		public bool ExpandOnClick
		{
			get { return (bool)GetValue(ExpandOnClickProperty); }
			set { SetValue(ExpandOnClickProperty, value); }
		}

		/// <summary>Identifies the <see cref="ShowCheckboxes"/> dependency property.</summary>
		public static readonly DependencyProperty ShowCheckboxesProperty =
			DependencyPropertyEx.Register<C1TreeView, bool>("ShowCheckboxes", false);

		/// <summary>Gets or sets whether the items show check boxes.</summary>
		public bool ShowCheckboxes
		{
			get { return (bool)GetValue(ShowCheckboxesProperty); }
			set { SetValue(ShowCheckboxesProperty, value); }
		}

		/// <summary>Identifies the <see cref="ShowLines"/> dependency property.</summary>
		public static readonly DependencyProperty ShowLinesProperty =
			DependencyPropertyEx.Register<C1TreeView, bool>("ShowLines", false);

		/// <summary>Gets or sets whether lines join the items to their parents.</summary>
		public bool ShowLines
		{
			get { return (bool)GetValue(ShowLinesProperty); }
			set { SetValue(ShowLinesProperty, value); }
		}

		/// <summary>Identifies the <see cref="IsVirtualizing"/> dependency property.</summary>
		public static readonly DependencyProperty IsVirtualizingProperty =
			DependencyPropertyEx.Register<C1TreeView, bool>("IsVirtualizing", true);

		/// <summary>Gets or sets whether only the items near the viewport are realized.</summary>
		public bool IsVirtualizing
		{
			get { return (bool)GetValue(IsVirtualizingProperty); }
			set { SetValue(IsVirtualizingProperty, value); }
		}

		/// <summary>Identifies the <see cref="EditTemplate"/> dependency property.</summary>
		public static readonly DependencyProperty EditTemplateProperty =
			DependencyPropertyEx.Register<C1TreeView, DataTemplate>("EditTemplate", null);

		/// <summary>Gets or sets the template an item's header takes while it is edited.</summary>
		public DataTemplate EditTemplate
		{
			get { return (DataTemplate)GetValue(EditTemplateProperty); }
			set { SetValue(EditTemplateProperty, value); }
		}

		/// <summary>Identifies the <see cref="AllowDragDrop"/> dependency property.</summary>
		public static readonly DependencyProperty AllowDragDropProperty =
			DependencyPropertyEx.Register<C1TreeView, bool>("AllowDragDrop", false, fOnChanged: (c, o, n) => c.AllowDrop = n);

		/// <summary>Gets or sets whether items can be dragged onto other items; Ctrl copies.</summary>
		public bool AllowDragDrop
		{
			get { return (bool)GetValue(AllowDragDropProperty); }
			set { SetValue(AllowDragDropProperty, value); }
		}

		/// <summary>
		/// Gets or sets the size of one item row. When unset, the first item measured sets it.
		/// </summary>
		public Size? ItemSize { get; set; }

		/// <summary>Gets the most recently selected item.</summary>
		public C1TreeViewItem SelectedItem { get; private set; }

		/// <summary>Gets the selected items, in the order they were selected.</summary>
		public IList<C1TreeViewItem> SelectedItems => _selectedItems.AsReadOnly();

		/// <summary>Gets the panel that hosts the top-level items.</summary>
		public C1TreeViewPanel Panel
		{
			get
			{
				if (_panel == null)
				{
					_panel = this.GetItemsHost(true) as C1TreeViewPanel;
				}
				return _panel;
			}
		}

		/// <summary>Gets the scroll viewer of the template.</summary>
		public ScrollViewer ScrollViewer => _scrollViewer;

		/// <summary>Gets the visible part of the items, in scroll content coordinates.</summary>
		public Rect Viewport
		{
			get
			{
				var sv = ScrollViewer;
				return sv == null ? Rect.Empty : new Rect(sv.HorizontalOffset, sv.VerticalOffset, sv.ViewportWidth, sv.ViewportHeight);
			}
		}
		#endregion

		#region Template and containers
		/// <summary>
		/// Takes the scroll viewer and the search box from the new template.
		/// </summary>
		public override void OnApplyTemplate()
		{
			if (_scrollViewer != null)
			{
				_scrollViewer.ScrollChanged -= OnScrollChanged;
			}
			if (_searchTextBox != null)
			{
				_searchTextBox.TextChanged -= OnSearchTextChanged;
				_searchTextBox.LostKeyboardFocus -= OnSearchTextBoxLostFocus;
			}

			base.OnApplyTemplate();
			_panel = null;
			_scrollViewer = GetTemplateChild("ScrollViewer") as ScrollViewer;
			_searchTextBox = GetTemplateChild("SearchTextBox") as TextBox;

			if (_scrollViewer != null)
			{
				// The panels realize the rows around the scroll offset, so a scroll measures them again.
				_scrollViewer.ScrollChanged += OnScrollChanged;
			}
			if (_searchTextBox != null)
			{
				_searchTextBox.TextChanged += OnSearchTextChanged;
				_searchTextBox.LostKeyboardFocus += OnSearchTextBoxLostFocus;
			}
		}

		private void OnScrollChanged(object sender, ScrollChangedEventArgs e)
		{
			Panel?.InvalidateMeasure();
		}

		protected override bool IsItemItsOwnContainerOverride(object item)
		{
			return item is C1TreeViewItem;
		}

		protected override DependencyObject GetContainerForItemOverride()
		{
			return new C1TreeViewItem();
		}

		protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
		{
			base.PrepareContainerForItemOverride(element, item);
			var container = element as C1TreeViewItem;
			if (container == null)
			{
				return;
			}

			RegisterDragSource(container);
			if (container.IsNullOfPanel())
			{
				CreateItemsPanelTemplate(container);
			}
			// Top-level items take the tree's line setting; each item hands it on to its children.
			container.SetBinding(C1TreeViewItem.ShowLinesProperty, this, "ShowLines");
			container.Position = ItemPosition.Root;
		}

		protected override void ClearContainerForItemOverride(DependencyObject element, object item)
		{
			base.ClearContainerForItemOverride(element, item);
			var container = element as C1TreeViewItem;
			if (container != null)
			{
				UnregisterDragSource(container);
				container.IsPrepared = false;
			}
		}

		/// <summary>
		/// Gives an item the tree's virtualizing panel for its children.
		/// </summary>
		internal void CreateItemsPanelTemplate(C1TreeViewItem container)
		{
			container.ItemsPanel = PanelTemplate;
		}

		/// <summary>
		/// Realized items of the tree, parents before their children.
		/// </summary>
		private IEnumerable<C1TreeViewItem> GetRealizedItems(ItemsControl owner)
		{
			foreach (var item in owner.Items)
			{
				var container = item as C1TreeViewItem ?? owner.ItemContainerGenerator.ContainerFromItem(item) as C1TreeViewItem;
				if (container != null)
				{
					yield return container;
					foreach (var child in GetRealizedItems(container))
					{
						yield return child;
					}
				}
			}
		}

		/// <summary>
		/// Visible items from the first top-level item on, in display order.
		/// </summary>
		private IEnumerable<C1TreeViewItem> GetVisibleItems()
		{
			var node = Items.IsEmpty ? null : GetContainer(Items[0]) as C1TreeViewItem;
			for (; node != null; node = node.NextVisibleNode)
			{
				yield return node;
			}
		}
		#endregion

		#region Selection
		/// <summary>
		/// Handles a click on an item: works out which items the click selects and unselects under
		/// the selection mode, lets SelectionChanging cancel it, and applies it.
		/// </summary>
		internal void HandleSelectionChanging(C1TreeViewItem item, bool select, bool isShiftPressed, bool isCtrlPressed)
		{
			var added = new List<C1TreeViewItem>();
			var removed = new List<C1TreeViewItem>();
			var mode = SelectionMode;
			if (mode == C1SelectionMode.None)
			{
				return;
			}

			if (mode == C1SelectionMode.Multiple || (mode == C1SelectionMode.Extended && isCtrlPressed))
			{
				// A click toggles the item and leaves the others.
				(select ? added : removed).Add(item);
			}
			else if (mode == C1SelectionMode.Extended && isShiftPressed && _anchorItem != null)
			{
				// The range runs from the anchor to the item, in display order.
				var visible = GetVisibleItems().ToList();
				int from = visible.IndexOf(_anchorItem), to = visible.IndexOf(item);
				var range = from < 0 || to < 0 ? new List<C1TreeViewItem> { item } : visible.GetRange(Math.Min(from, to), Math.Abs(to - from) + 1);
				removed.AddRange(_selectedItems.Except(range));
				added.AddRange(range.Where(i => !i.IsSelected));
			}
			else
			{
				removed.AddRange(_selectedItems.Where(i => i != item));
				if (!item.IsSelected)
				{
					added.Add(item);
				}
			}

			var args = new SelectionChangingEventArgs(removed, added);
			SelectionChanging?.Invoke(this, args);
			if (args.Cancel)
			{
				return;
			}

			foreach (var i in removed)
			{
				i.IsSelected = false;
			}
			foreach (var i in added)
			{
				i.IsSelected = true;
			}
			if (!isShiftPressed || _anchorItem == null)
			{
				_anchorItem = item;
			}
		}

		/// <summary>
		/// Records a change of an item's IsSelected. In Single and Tree mode, and in Extended mode
		/// without Ctrl or Shift, a newly selected item unselects the others.
		/// </summary>
		internal void HandleSelectionChange(C1TreeViewItem item, bool isSelected, bool isCtrlPressed, bool isShiftPressed)
		{
			var added = new List<C1TreeViewItem>();
			var removed = new List<C1TreeViewItem>();
			if (isSelected)
			{
				if (!_selectedItems.Contains(item))
				{
					_selectedItems.Add(item);
					added.Add(item);
				}
				var mode = SelectionMode;
				if (mode == C1SelectionMode.Single || mode == C1SelectionMode.Tree || (mode == C1SelectionMode.Extended && !isCtrlPressed && !isShiftPressed))
				{
					foreach (var other in _selectedItems.Where(i => i != item).ToList())
					{
						other.IsSelected = false;
					}
				}
				SelectedItem = item;
			}
			else if (_selectedItems.Remove(item))
			{
				removed.Add(item);
				if (SelectedItem == item)
				{
					SelectedItem = _selectedItems.LastOrDefault();
				}
			}

			if (added.Count > 0 || removed.Count > 0)
			{
				SelectionChanged?.Invoke(this, new SelectionChangedEventArgs(System.Windows.Controls.Primitives.Selector.SelectionChangedEvent, removed, added));
			}
		}

		/// <summary>
		/// Unselects every selected item.
		/// </summary>
		public void ClearSelection()
		{
			foreach (var item in _selectedItems.ToList())
			{
				item.IsSelected = false;
			}
			_anchorItem = null;
		}

		/// <summary>
		/// Unchecks every realized item but the given one.
		/// </summary>
		internal void UncheckAll(C1TreeViewItem except)
		{
			foreach (var item in GetRealizedItems(this).ToList())
			{
				if (item != except && item.IsChecked != false)
				{
					item.IsChecked = false;
				}
			}
		}
		#endregion

		#region Expansion
		/// <summary>
		/// Records an expanded item. In Single expand mode the other expanded items collapse,
		/// except the item's own ancestors.
		/// </summary>
		internal void RegisterExpandedItem(C1TreeViewItem item)
		{
			if (!_expandedItems.Contains(item))
			{
				_expandedItems.Add(item);
			}
			if (ExpandMode == TreeViewExpandMode.Single)
			{
				foreach (var other in _expandedItems.Where(i => i != item && !i.IsAncestorOf(item)).ToList())
				{
					other.IsExpanded = false;
				}
			}
		}

		internal void UnRegisterExpandedItem(C1TreeViewItem item)
		{
			_expandedItems.Remove(item);
		}
		#endregion

		#region Scrolling
		/// <summary>
		/// Scrolls so that the item's top (isUp) or bottom edge is in view, with the header of the
		/// node before or after it.
		/// </summary>
		internal void ScrollToItem(C1TreeViewItem item, bool isUp)
		{
			var sv = ScrollViewer;
			if (sv == null || Panel == null || AutoScrollMode == AutoScrollMode.None)
			{
				return;
			}

			var position = Panel.GetItemPosition(item, isUp);
			if (isUp && position < sv.VerticalOffset)
			{
				sv.ScrollToVerticalOffset(Math.Max(0, position));
			}
			else if (!isUp && position > sv.VerticalOffset + sv.ViewportHeight)
			{
				sv.ScrollToVerticalOffset(position - sv.ViewportHeight);
			}
		}
		#endregion

		#region Keyboard and search
		/// <summary>
		/// Keyboard navigation from the selected item: arrows move and expand or collapse, Home
		/// and End go to the ends, Space toggles the check box, F2 edits, Enter ends and Escape
		/// cancels an edit.
		/// </summary>
		internal void OnKeyDown(C1KeyEventArgs e)
		{
			var current = SelectedItem;
			C1TreeViewItem target = null;
			switch (e.Key)
			{
				case Key.Down:
					target = current == null ? GetVisibleItems().FirstOrDefault() : current.NextVisibleNode;
					break;
				case Key.Up:
					target = current?.PrevVisibleNode;
					break;
				case Key.Home:
					target = GetVisibleItems().FirstOrDefault();
					break;
				case Key.End:
					target = GetVisibleItems().LastOrDefault();
					break;
				case Key.Right:
					if (current != null && current.HasItems)
					{
						if (current.IsExpanded)
						{
							target = current.FirstNode;
						}
						else
						{
							current.Expand();
						}
					}
					break;
				case Key.Left:
					if (current != null)
					{
						if (current.IsExpanded)
						{
							current.Collapse();
						}
						else
						{
							target = current.ParentItem;
						}
					}
					break;
				case Key.Space:
					if (current != null && ShowCheckboxes && SelectionMode != C1SelectionMode.None)
					{
						current.IsChecked = current.IsChecked != true;
					}
					break;
				case Key.F2:
					current?.StartEditing();
					break;
				case Key.Enter:
				case Key.Escape:
					if (current == null || !current.IsEditing)
					{
						return;
					}
					current.FinishEditing(e.Key == Key.Escape);
					break;
				default:
					return;
			}

			e.Handled = true;
			if (target != null)
			{
				// Selected by key, the item is scrolled to by EnsureVisible, which also focuses it.
				target.SetKeyPressed(true);
				try
				{
					HandleSelectionChanging(target, true, e.IsShiftPressed, false);
				}
				finally
				{
					target.SetKeyPressed(false);
				}
				target.EnsureVisible();
			}
		}

		/// <summary>
		/// Moves the focus to the search box, so that typed text goes to the auto search.
		/// </summary>
		internal void SetSearchTextBoxFocus()
		{
			_searchTextBox?.Focus();
		}

		private void OnSearchTextChanged(object sender, TextChangedEventArgs e)
		{
			var buffer = _searchTextBox.Text;
			var args = new AutoSearchBufferChangedEventArgs(buffer);
			AutoSearchBufferChanged?.Invoke(this, args);
			if (string.IsNullOrEmpty(buffer))
			{
				return;
			}

			// Positions a handler gave are positions among the visible items; without them the
			// first visible item whose header starts with the text is chosen.
			var visible = GetVisibleItems().ToList();
			var match = args.Indexes != null && args.Indexes.Count > 0
				? visible.ElementAtOrDefault(args.Indexes[0])
				: visible.FirstOrDefault(i => i.Header != null && i.Header.ToString().StartsWith(buffer, StringComparison.CurrentCultureIgnoreCase));
			if (match != null && SelectionMode != C1SelectionMode.None)
			{
				HandleSelectionChanging(match, true, false, false);
				match.EnsureVisible();
			}
		}

		private void OnSearchTextBoxLostFocus(object sender, KeyboardFocusChangedEventArgs e)
		{
			// A new search starts with the next typed text.
			_searchTextBox.Text = string.Empty;
		}
		#endregion

		#region Drag and drop
		/// <summary>
		/// Lets the item be dragged: a press and a move by the system drag distance starts a drag
		/// of the item while AllowDragDrop is set.
		/// </summary>
		internal void RegisterDragSource(C1TreeViewItem item)
		{
			if (item != null)
			{
				UnregisterDragSource(item);
				item.PreviewMouseLeftButtonDown += DragSource_PreviewMouseLeftButtonDown;
				item.MouseMove += DragSource_MouseMove;
			}
		}

		internal void UnregisterDragSource(C1TreeViewItem item)
		{
			if (item != null)
			{
				item.PreviewMouseLeftButtonDown -= DragSource_PreviewMouseLeftButtonDown;
				item.MouseMove -= DragSource_MouseMove;
			}
		}

		private void DragSource_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			_dragStart = e.GetPosition(this);
		}

		private void DragSource_MouseMove(object sender, MouseEventArgs e)
		{
			// MouseMove bubbles, so the innermost item under the mouse starts the drag.
			if (!AllowDragDrop || _dragStart == null || e.LeftButton != MouseButtonState.Pressed || e.Handled)
			{
				return;
			}
			var moved = e.GetPosition(this) - _dragStart.Value;
			if (Math.Abs(moved.X) < SystemParameters.MinimumHorizontalDragDistance && Math.Abs(moved.Y) < SystemParameters.MinimumVerticalDragDistance)
			{
				return;
			}
			_dragStart = null;
			e.Handled = true;
			var item = (C1TreeViewItem)sender;
			DragDrop.DoDragDrop(item, new DataObject(typeof(C1TreeViewItem), item), DragDropEffects.Move | DragDropEffects.Copy);
		}

		/// <summary>
		/// Drops a dragged item of this tree into the item under the mouse: moved, or copied with
		/// Ctrl. Items that come from an ItemsSource stay where they are.
		/// </summary>
		protected override void OnDrop(DragEventArgs e)
		{
			base.OnDrop(e);
			var source = e.Data.GetData(typeof(C1TreeViewItem)) as C1TreeViewItem;
			var target = (e.OriginalSource as DependencyObject)?.GetParents(false).OfType<C1TreeViewItem>().FirstOrDefault();
			var action = (e.KeyStates & DragDropKeyStates.ControlKey) != 0 ? DropAction.Copy : DropAction.Move;
			if (source == null || target == null || source == target || source.IsAncestorOf(target) || target.ItemsSource != null
				|| source.TreeView != this || (action == DropAction.Move && source.ParentPresenter.ItemsSource != null))
			{
				e.Effects = DragDropEffects.None;
				return;
			}

			if (action == DropAction.Move)
			{
				source.ParentPresenter.Items.Remove(source);
				target.Items.Add(source);
			}
			else
			{
				target.Items.Add(source.Clone(source));
			}
			target.Expand();
			e.Effects = action == DropAction.Move ? DragDropEffects.Move : DragDropEffects.Copy;
			e.Handled = true;
		}
		#endregion
	}
}
