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
	/// nodes, laid out by virtualizing <see cref="C1TreeViewPanel"/>s: the members its items and
	/// panels call.
	/// </summary>
	[TemplatePart(Name = "ScrollViewer", Type = typeof(ScrollViewer))]
	[TemplatePart(Name = "SearchTextBox", Type = typeof(TextBox))]
	public class C1TreeView : C1HierarchicalPresenter
	{
		private static readonly ItemsPanelTemplate PanelTemplate = CreatePanelTemplate();

		private readonly List<C1TreeViewItem> _selectedItems = new List<C1TreeViewItem>();
		private readonly List<C1TreeViewItem> _expandedItems = new List<C1TreeViewItem>();
		private C1TreeViewPanel _panel;
		private TextBox _searchTextBox;
		private C1TreeViewItem _anchorItem;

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
		/// <summary>Gets or sets how items are selected and checked.</summary>
		public C1SelectionMode SelectionMode { get; set; } = C1SelectionMode.Single;

		/// <summary>Gets or sets whether one node or any number of nodes can be expanded.</summary>
		public TreeViewExpandMode ExpandMode { get; set; } = TreeViewExpandMode.Multiple;

		/// <summary>Gets or sets the directions in which the tree scrolls to show a selected item.</summary>
		public AutoScrollMode AutoScrollMode { get; set; } = AutoScrollMode.Vertical;

		/// <summary>Gets or sets whether a click toggles an item; otherwise a double click does.</summary>
		public bool ExpandOnClick { get; set; }

		/// <summary>Gets or sets whether the items show check boxes.</summary>
		public bool ShowCheckboxes { get; set; }

		/// <summary>Gets or sets whether only the items near the viewport are realized.</summary>
		public bool IsVirtualizing { get; set; } = true;

		/// <summary>Gets or sets the template an item's header takes while it is edited.</summary>
		public DataTemplate EditTemplate { get; set; }

		/// <summary>
		/// Gets or sets the size of one item row. When unset, the first item measured sets it.
		/// </summary>
		public Size? ItemSize { get; set; }

		/// <summary>Gets the most recently selected item.</summary>
		public C1TreeViewItem SelectedItem { get; private set; }

		/// <summary>Gets the panel that hosts the top-level items.</summary>
		public C1TreeViewPanel Panel => _panel ?? (_panel = this.GetItemsHost(true) as C1TreeViewPanel);

		/// <summary>Gets the scroll viewer of the template.</summary>
		public ScrollViewer ScrollViewer { get; private set; }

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
			if (ScrollViewer != null)
			{
				ScrollViewer.ScrollChanged -= OnScrollChanged;
			}
			base.OnApplyTemplate();
			_panel = null;
			ScrollViewer = GetTemplateChild("ScrollViewer") as ScrollViewer;
			_searchTextBox = GetTemplateChild("SearchTextBox") as TextBox;
			if (ScrollViewer != null)
			{
				// The panels realize the rows around the scroll offset, so a scroll measures them again.
				ScrollViewer.ScrollChanged += OnScrollChanged;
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
			if (container.IsNullOfPanel())
			{
				CreateItemsPanelTemplate(container);
			}
			container.Position = ItemPosition.Root;
		}

		protected override void ClearContainerForItemOverride(DependencyObject element, object item)
		{
			base.ClearContainerForItemOverride(element, item);
			if (element is C1TreeViewItem container)
			{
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
		/// Items are not dragged here (no drop target is offered): an item's children register nothing.
		/// </summary>
		internal void RegisterDragSource(C1TreeViewItem item)
		{
		}

		internal void UnregisterDragSource(C1TreeViewItem item)
		{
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
			if (isSelected)
			{
				if (!_selectedItems.Contains(item))
				{
					_selectedItems.Add(item);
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
			else if (_selectedItems.Remove(item) && SelectedItem == item)
			{
				SelectedItem = _selectedItems.LastOrDefault();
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

		#region Expansion and scrolling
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

		#region Keyboard
		/// <summary>
		/// Keyboard navigation from the selected item: arrows move and expand or collapse, Home
		/// and End go to the ends, Space toggles the check box, F2 edits, Enter ends and Escape
		/// cancels an edit. Other keys are left to the search box.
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
		/// Moves the focus to the search box, where keys the tree leaves go.
		/// </summary>
		internal void SetSearchTextBoxFocus()
		{
			_searchTextBox?.Focus();
		}
		#endregion
	}
}
