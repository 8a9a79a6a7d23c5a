/*
 * Virtualizes one level of a tree view. The panel owned by the root tree and the panel of each
 * expanded item keep a table of row heights, seeded with a default item size, and create
 * containers only for the rows near the scroll viewer's visible area. MeasureOverride turns the
 * scroll offset into this panel's own coordinates by subtracting the rows of ancestor panels above
 * it. It then picks an index range, either from the height table or from a range that
 * BringIndexIntoView prepared. It generates and measures those containers, writes their real
 * heights back into the table and drops containers outside the range. ArrangeOverride stacks
 * children at the offsets the table reports, and collection changes or Refresh discard the tables
 * so they rebuild from the default size.
 */
#nullable disable

using System;

namespace C1.WPF.TreeView
{
  public class C1TreeViewPanel : System.Windows.Controls.VirtualizingPanel
  {
    /// <summary>
    /// Cached by GeneratorForPanel and used to map realized containers back to item indexes.
    /// </summary>
    private System.Windows.Controls.ItemContainerGenerator _generator;

    /// <summary>
    /// Filled on the first read of Owner. TreeView reads this field directly, so it returns null
    /// until Owner has been read at least once.
    /// </summary>
    private System.Windows.Controls.ItemsControl _control;

    /// <summary>
    /// Holds the rectangle and index range of the latest measure. RecycleContainers uses its
    /// indexes to decide which children to drop.
    /// </summary>
    private C1TreeViewViewport _viewport;

    /// <summary>
    /// Cache for EstimatedItemSize. Refresh clears it.
    /// </summary>
    private System.Windows.Size? _firstItemDesiredSize;

    /// <summary>
    /// Row-height table built lazily by ScrollingTable. It is nulled on Add, Remove and Refresh so
    /// the next read rebuilds it sized to the current item count.
    /// </summary>
    private AggregatingTable<double, DoubleSumAggregator> _table;

    /// <summary>
    /// Fraction of the viewport height added both above and below by AugmentViewport. With 1.0, a
    /// viewport 400 high at offset 1000 becomes the range 600 to 1800.
    /// </summary>
    private const double ViewportGap = 1.0;

    /// <summary>
    /// While true, MeasureOverride takes the range from the two fields below instead of the height
    /// table and skips the early virtualization cutoff.
    /// </summary>
    private bool _isBringIntoView = false;

    /// <summary>
    /// First index of the range that BringIndexIntoView computed for the next measure.
    /// </summary>
    private int _bringIntoViewFirstIndex = 0;

    private int _bringIntoViewLastIndex = 0;

    /// <summary>
    /// Index range realized by the last measure. BringIndexIntoView compares its target index
    /// against it.
    /// </summary>
    private int _firstVisibleIndex;

    private int _lastVisibleIndex;

    /// <summary>
    /// One default height per item. MeasureOverride returns an empty size while this is null or
    /// empty, so it must exist before any container is realized.
    /// </summary>
    private double[] _originalTable;

    /// <summary>
    /// Direction chosen by the last BringIndexIntoView. Descendant panels read it through
    /// CheckedParentIsNoneDirection.
    /// </summary>
    private ScrollingDirection _scrollingDirection;

    public C1TreeViewPanel()
      : base()
    {
      // Each panel gets its own viewport, which keeps a reference back to this panel.
      this._viewport = new C1TreeViewViewport(this);
    }

    public System.Windows.Controls.ItemsControl Owner
    {
      get
      {
        if (this._control == null)
        {
          this._control = System.Windows.Controls.ItemsControl.GetItemsOwner(this);
        }
        return this._control;
      }
    }

    public C1TreeView TreeView
    {
      get
      {
        if (this._control == null)
        {
          return null;
        }
        var item = this._control as C1TreeViewItem;
        // An item owner delegates to its own TreeView property; otherwise the owner is the root
        // tree itself.
        return item == null ? this._control as C1TreeView : item.TreeView;
      }
    }

    public System.Windows.Thickness Padding
    {
      get
      {
        // GetIndexAt subtracts the top of this padding before looking up a row by vertical
        // position.
        return this.Owner.Padding;
      }
    }

    /// <summary>
    /// Widest width measured so far, reported as the extent width. AfterItemMeasure only increases
    /// it, and Refresh resets it to 0.
    /// </summary>
    internal double NonScrollingLength { get; set; }

    internal double[] OrignialTable
    {
      get
      {
        return this._originalTable;
      }
    }

    internal ScrollingDirection ScrollingDirection
    {
      get
      {
        return this._scrollingDirection;
      }
      set
      {
        this._scrollingDirection = value;
      }
    }

    internal bool IsBringIntoView
    {
      get
      {
        return this._isBringIntoView;
      }
      set
      {
        this._isBringIntoView = value;
      }
    }

    /// <summary>
    /// Builds _originalTable once, with one entry per item, each equal to the default height. If no
    /// default size can be found the array stays null, and MeasureOverride then returns an empty
    /// size.
    /// </summary>
    private void InitialDefaultValue()
    {
      if (this._originalTable == null)
      {
        double matrix;
        if (DefaultItemSize.HasValue)
        {
          matrix = DefaultItemSize.Value.Height;
          this._originalTable = new double[this.Owner.Items.Count];
          for (var i = 0; i < this._originalTable.Length; i++)
          {
            this._originalTable[i] = matrix;
          }
        }
      }
    }

    /// <summary>
    /// Built on first use with every row at the default height; for example, 5 items at 20 give a
    /// total length of 100. Measured heights later replace entries through AfterItemMeasure.
    /// Returns null when there are no items.
    /// </summary>
    internal AggregatingTable<double, DoubleSumAggregator> ScrollingTable
    {
      get
      {
        if (this._table == null && !this.Owner.Items.IsEmpty)
        {
          var resultArray = new double[this.Owner.Items.Count];
          for (var i = 0; i < resultArray.Length; i++)
          {
            resultArray[i] = DefaultItemSize.Value.Height;
          }
          this._table = new AggregatingTable<double, DoubleSumAggregator>(resultArray);
        }
        return this._table;
      }
    }

    /// <summary>
    /// Prefers the tree's ItemSize. Otherwise it realizes the container for index 0 and measures it
    /// without constraints. It stores the result in TreeView.ItemSize, so later calls from any
    /// panel of the same tree take the first branch. Returns null when there are no items or the
    /// first container is not a C1TreeViewItem.
    /// </summary>
    internal System.Windows.Size? DefaultItemSize
    {
      get
      {
        if (this.TreeView.ItemSize != null)
        {
          return this.TreeView.ItemSize.Value;
        }

        if (!this.Owner.Items.IsEmpty)
        {
          var childrenCollection = this.Children;
          var isNewlyRealized = false;
          var generator = base.ItemContainerGenerator;
          var generatorPosition = generator.GeneratorPositionFromIndex(0);
          // Starting with allowStartAtRealizedItem true lets the generator hand back an existing
          // container for index 0 instead of skipping it.
          using (var tmpGenerator = generator.StartAt(
                     generatorPosition, System.Windows.Controls.Primitives.GeneratorDirection.Forward, true))
          {
            var child = generator.GenerateNext(out isNewlyRealized) as C1TreeViewItem;
            if (child != null)
            {
              // The container may already be a child from an earlier measure, so it is added only
              // when it is missing.
              if (!childrenCollection.Contains(child))
              {
                base.AddInternalChild(child);
              }

              generator.PrepareItemContainer(child);
              this.AfterItemPrepared(child);

              // IsMeasuring is true only for the duration of this probe measure.
              child.IsMeasuring = true;
              child.Measure(new System.Windows.Size(double.PositiveInfinity, double.PositiveInfinity));
              child.IsMeasuring = false;

              var measureSize = child.DesiredSize;
              // ItemSize is written only when it is still unset, so a size someone set in the
              // meantime wins.
              if (!this.TreeView.ItemSize.HasValue)
              {
                this.TreeView.ItemSize = measureSize;
              }
              return this.TreeView.ItemSize;
            }
          }
        }

        return null;
      }
    }

    /// <summary>
    /// Performs the same probe of the first container, without setting IsMeasuring or touching
    /// TreeView.ItemSize. The size is cached in _firstItemDesiredSize, and an empty Size is
    /// returned when there are no items.
    /// </summary>
    internal System.Windows.Size EstimatedItemSize
    {
      get
      {
        if (this._firstItemDesiredSize != null)
        {
          return this._firstItemDesiredSize.Value;
        }
        if (!this.Owner.Items.IsEmpty)
        {
          var childrenCollection = this.Children;
          var isNewlyRealized = false;
          var generator = base.ItemContainerGenerator;
          var generatorPosition = generator.GeneratorPositionFromIndex(0);

          using (var tmpGenerator = generator.StartAt(
                     generatorPosition, System.Windows.Controls.Primitives.GeneratorDirection.Forward, true))
          {
            var child = generator.GenerateNext(out isNewlyRealized) as C1TreeViewItem;
            if (child != null)
            {
              if (!childrenCollection.Contains(child))
              {
                base.AddInternalChild(child);
              }

              generator.PrepareItemContainer(child);
              this.AfterItemPrepared(child);

              child.Measure(new System.Windows.Size(double.PositiveInfinity, double.PositiveInfinity));
              this._firstItemDesiredSize = child.DesiredSize;
              return this._firstItemDesiredSize.Value;
            }
          }
        }

        return new System.Windows.Size();
      }
    }

    protected System.Windows.Controls.ScrollViewer ScrollViewer
    {
      get
      {
        return this.TreeView?.ScrollViewer;
      }
    }

    /// <summary>
    /// Infinite in both directions, so children report their natural size. AfterItemMeasure takes
    /// the desired size for any infinite dimension, so an override that returns finite values
    /// forces every row to that size.
    /// </summary>
    protected virtual System.Windows.Size MeasureSize
    {
      get
      {
        return new System.Windows.Size(double.PositiveInfinity, double.PositiveInfinity);
      }
    }

    internal System.Windows.Controls.ItemContainerGenerator GeneratorForPanel
    {
      get
      {
        if (this._generator == null)
        {
          // Children is read only for its side effect, so the child collection exists before the
          // panel's generator is requested.
          var forceCreation = this.Children;
          this._generator = this.ItemContainerGenerator.GetItemContainerGeneratorForPanel(this);
        }
        return this._generator;
      }
    }

    /// <summary>
    /// Finds the panel that hosts the item: the panel of its ParentPresenter, whether that is the
    /// root tree or an item. Returns null when there is no presenter.
    /// </summary>
    private C1TreeViewPanel GetPanelByItem(C1TreeViewItem item)
    {
      if (item == null)
      {
        return null;
      }

      var itemsControl = item.ParentPresenter;
      if (itemsControl != null)
      {
        var tree = itemsControl as C1TreeView;
        if (tree == null)
        {
          return (itemsControl as C1TreeViewItem).Panel;
        }
        else
        {
          return tree.Panel;
        }
      }

      return null;
    }

    /// <summary>
    /// Returns null at the root tree, so loops that climb with it stop there.
    /// </summary>
    private System.Windows.Controls.ItemsControl GetParentPresenter(System.Windows.Controls.ItemsControl item)
    {
      if (item is C1TreeView || item == null)
      {
        return null;
      }
      return (item as C1TreeViewItem).ParentPresenter;
    }

    /// <summary>
    /// When an item collapses, its row in the hosting panel shrinks back to the default height, and
    /// each expanded ancestor's row shrinks by the same amount. Example: the row was 120 and the
    /// default is 20, so originalHeight is 100 and the row becomes 20. An expanded parent row of
    /// 300 becomes 200, and a grandparent row of 500 becomes 400. Expanding, or a negative index,
    /// only invalidates the root panel's measure, which re-measures the heights.
    /// </summary>
    internal void UpdateScrollTable(C1TreeViewItem item)
    {
      if (item == null)
      {
        return;
      }

      var index = item.Index;
      if (!item.IsExpanded && index >= 0)
      {
        var panel = this.GetPanelByItem(item);
        var originalHeight = panel.ScrollingTable.GetLength(index) - panel.DefaultItemSize.Value.Height;
        panel.ScrollingTable.Update(index,
          panel.DefaultItemSize.Value.Height);
        System.Windows.Controls.ItemsControl itemParent = this.GetParentPresenter(item);
        // Collapsed ancestors are skipped but still climbed through, because their rows already
        // sit at the default height.
        while (itemParent != null && itemParent is C1TreeViewItem)
        {
          panel = this.GetPanelByItem(itemParent as C1TreeViewItem);
          var parentItem = itemParent as C1TreeViewItem;
          index = parentItem.Index;
          if (parentItem.IsExpanded)
          {
            panel.ScrollingTable.Update(index,
              panel.ScrollingTable.GetLength(index) - originalHeight);
          }
          itemParent = this.GetParentPresenter(itemParent as C1TreeViewItem);
        }
      }
      else
      {
        this.TreeView.Panel.InvalidateMeasure();
      }
    }

    /// <summary>
    /// Add and Remove change the item count, so both tables are dropped to be rebuilt at the new
    /// size, and Remove also detaches every child. Replace and Move keep the count, so the tables
    /// stay. Reset drops only _originalTable.
    /// </summary>
    protected override void OnItemsChanged(
              object sender,
              System.Windows.Controls.Primitives.ItemsChangedEventArgs args)
    {
      base.OnItemsChanged(sender, args);
      switch (args.Action)
      {
        case System.Collections.Specialized.NotifyCollectionChangedAction.Add:
          this._table = null;
          this._originalTable = null;
          break;
        case System.Collections.Specialized.NotifyCollectionChangedAction.Remove:
          this._table = null;
          this._originalTable = null;
          this.RemoveFromPanel();
          break;
        case System.Collections.Specialized.NotifyCollectionChangedAction.Replace:
        case System.Collections.Specialized.NotifyCollectionChangedAction.Move:
          break;
        case System.Collections.Specialized.NotifyCollectionChangedAction.Reset:
          this._originalTable = null;
          break;
      }
    }

    /// <summary>
    /// IsPrepared tells CreateContainerByIndex and MeasureOverride that the container is already a
    /// child and prepared, so they do not add it again.
    /// </summary>
    protected virtual void AfterItemPrepared(C1TreeViewItem treeViewItem)
    {
      treeViewItem.IsPrepared = true;
    }

    /// <summary>
    /// Clearing the flag makes the next realization of this container add and prepare it again.
    /// </summary>
    protected virtual void BeforeItemRecycled(C1TreeViewItem treeViewItem)
    {
      treeViewItem.IsPrepared = false;
    }

    /// <summary>
    /// Clears IsPrepared on every child before removing them all, so later realizations add and
    /// prepare each container afresh.
    /// </summary>
    internal void RemoveFromPanel()
    {
      for (var i = 0; i < this.Children.Count; i++)
      {
        (this.Children[i] as C1TreeViewItem).IsPrepared = false;
      }
      base.RemoveInternalChildRange(0, this.Children.Count);
    }

    /// <summary>
    /// Adds up the distance from the top of the scroll content to this nested panel, climbing one
    /// level per call. Each level adds the owning item's default header height plus the rows of all
    /// earlier siblings in the parent panel. Example: an item at index 2 of the root, with rows of
    /// 20 and 60 above it and a default of 20, gives 20 + 20 + 60 = 100. Recursion ends at the root
    /// panel, whose owner is not an item.
    /// </summary>
    private void GetHeightRelativeToScrollView(C1TreeViewPanel panel, ref double calculatedHeight)
    {
      if (panel.Owner is C1TreeViewItem item && panel != null)
      {
        C1TreeViewPanel parentPanel = null;
        if (item.ParentPresenter != null)
        {
          if (item.ParentPresenter is C1TreeView)
          {
            parentPanel = (item.ParentPresenter as C1TreeView).Panel;
          }
          else if (item.ParentPresenter is C1TreeViewItem)
          {
            parentPanel = (item.ParentPresenter as C1TreeViewItem).Panel;
          }

          var items = item.ParentPresenter.Items;
          // The item is looked up by its Header first, and then as its own container when that
          // lookup fails.
          var index = items.IndexOf(item.Header);
          if (index == -1 && !items.IsEmpty)
          {
            index = items.IndexOf(item);
          }
          calculatedHeight = calculatedHeight + parentPanel.DefaultItemSize.Value.Height;
          if (index > 0)
          {
            for (var cur = 0; cur < index; cur++)
            {
              calculatedHeight = parentPanel.ScrollingTable.GetLength(cur) + calculatedHeight;
            }
          }

          this.GetHeightRelativeToScrollView(parentPanel, ref calculatedHeight);
        }
      }
    }

    internal void BringIntoView(int index)
    {
      BringIndexIntoView(index);
    }

    /// <summary>
    /// Climbs from the owner's parent upward and returns false as soon as any ancestor panel has a
    /// pending scrolling direction. The owner's own panel is not checked.
    /// </summary>
    private bool CheckedParentIsNoneDirection()
    {
      var item = Owner as C1TreeViewItem;
      var parentIsNoneDirection = true;

      while (item != null)
      {
        item = item.ParentItem;
        if (item != null && item.Panel != null && item.Panel.ScrollingDirection != ScrollingDirection.None)
        {
          parentIsNoneDirection = false;
          break;
        }
      }

      return parentIsNoneDirection;
    }

    /// <summary>
    /// Computes the index range for the next measure rather than scrolling directly. A target
    /// strictly inside the current range ends with direction None, unless an ancestor is scrolling;
    /// in that case the current range becomes the starting range. Otherwise the range grows from
    /// the target by measuring neighbours against a budget of twice the viewport height.
    /// MeasureItem receives the remaining budget and returns the height it used, setting
    /// isOutOfView when walking should stop.
    /// </summary>
    protected override void BringIndexIntoView(int index)
    {
      _isBringIntoView = true;
      _bringIntoViewFirstIndex = _bringIntoViewLastIndex = index;
      if (index > _firstVisibleIndex && index < _lastVisibleIndex)
      {
        if (CheckedParentIsNoneDirection())
        {
          _scrollingDirection = ScrollingDirection.None;
          return;
        }
        else
        {
          _bringIntoViewFirstIndex = _firstVisibleIndex;
          _bringIntoViewLastIndex = _lastVisibleIndex;
        }
      }

      // An out-of-range target leaves direction None and the previously computed indexes
      // untouched.
      if (index < 0 || index > Owner.Items.Count)
      {
        _scrollingDirection = ScrollingDirection.None;
        return;
      }

      // Both this block and the Down block run when the current range is the single target index,
      // and the Down block then sets the final direction. Example: a viewport of 300 gives a
      // budget of 600, minus a default of 20, which leaves 580.
      if (index <= _firstVisibleIndex)
      {
        _scrollingDirection = ScrollingDirection.Up;
        ContainerFromIndex(_bringIntoViewLastIndex);
        double viewportHeight = TreeView.Viewport.Height * 2;
        viewportHeight -= DefaultItemSize.Value.Height;
        if (viewportHeight >= 0)
        {
          // Walks backward from the target, subtracting each measured height. The walk stops only
          // at index 0 or when MeasureItem reports out of view.
          while (_bringIntoViewFirstIndex > 0)
          {
            _bringIntoViewFirstIndex--;
            if (_bringIntoViewFirstIndex < 0)
            {
              break;
            }

            var item = ContainerFromIndex(_bringIntoViewFirstIndex);
            bool isOutOfView = false;
            var itemActualHeight = item.MeasureItem(viewportHeight, DefaultItemSize.Value.Height, ref isOutOfView);

            if (isOutOfView)
              break;

            viewportHeight -= itemActualHeight;
          }

          // The forward walk restarts with the full double-height budget, without the default
          // height subtracted, and stops when the budget goes negative, an item is out of view, or
          // the last item is reached.
          viewportHeight = TreeView.Viewport.Height * 2;
          while (_bringIntoViewLastIndex < Owner.Items.Count)
          {
            if (_bringIntoViewLastIndex > Owner.Items.Count - 1)
            {
              break;
            }

            var item = ContainerFromIndex(_bringIntoViewLastIndex);
            bool isOutOfView = false;
            var itemActualHeight = item.MeasureItem(viewportHeight, DefaultItemSize.Value.Height, ref isOutOfView);

            if (isOutOfView)
              break;

            viewportHeight -= itemActualHeight;
            if (viewportHeight < 0)
            {
              break;
            }

            _bringIntoViewLastIndex++;
          }
        }
        else
        {
          // A viewport shorter than half a row leaves only the target in the range.
          _bringIntoViewFirstIndex = index;
        }
      }

      if (index >= _lastVisibleIndex)
      {
        _scrollingDirection = ScrollingDirection.Down;
        var actualHeight = TreeView.Viewport.Height * 2;
        actualHeight -= DefaultItemSize.Value.Height;
        // Unlike the Up case, the backward and forward walks share one remaining budget, so rows
        // taken above the target reduce how far the range reaches below it.
        if (actualHeight >= 0)
        {
          while (_bringIntoViewFirstIndex > 0)
          {
            _bringIntoViewFirstIndex--;
            if (_bringIntoViewFirstIndex < 0)
            {
              break;
            }

            var item = ContainerFromIndex(_bringIntoViewFirstIndex);
            bool isOutOfView = false;
            var itemActualHeight = item.MeasureItem(actualHeight, DefaultItemSize.Value.Height, ref isOutOfView);

            if (isOutOfView)
              break;

            actualHeight -= itemActualHeight;
          }
        }
        else
        {
          _bringIntoViewFirstIndex = index;
          return;
        }

        while (_bringIntoViewLastIndex < Owner.Items.Count)
        {
          if (_bringIntoViewLastIndex > Owner.Items.Count - 1)
          {
            break;
          }

          var item = ContainerFromIndex(_bringIntoViewLastIndex);
          bool isOutOfView = false;
          var itemActualHeight = item.MeasureItem(actualHeight, DefaultItemSize.Value.Height, ref isOutOfView);

          if (isOutOfView)
            break;

          actualHeight -= itemActualHeight;
          if (actualHeight < 0)
          {
            break;
          }

          _bringIntoViewLastIndex++;
        }
      }
    }

    /// <summary>
    /// Generates the container at the index, adds and prepares it when it is not already prepared,
    /// and measures it with MeasureSize. Returns null for an index outside the items or when the
    /// generator does not yield a UIElement.
    /// </summary>
    private C1TreeViewItem CreateContainerByIndex(int index)
    {
      var itemCount = this.Owner.Items.Count;
      if (index < 0 || index > itemCount - 1)
      {
        return null;
      }

      System.Windows.Controls.Primitives.GeneratorPosition generatorPosition =
                  this.ItemContainerGenerator.GeneratorPositionFromIndex(index);
      using (this.ItemContainerGenerator.StartAt(generatorPosition,
                 System.Windows.Controls.Primitives.GeneratorDirection.Forward, true))
      {
        var isNewlyRealized = false;
        if (!(this.ItemContainerGenerator.GenerateNext(out isNewlyRealized) is System.Windows.UIElement child))
        {
          return null;
        }

        var container = child as C1TreeViewItem;
        if (!container.IsPrepared)
        {
          this.AddInternalChild(child);
          this.ItemContainerGenerator.PrepareItemContainer(child);
          this.AfterItemPrepared(container);
        }

        container.Measure(this.MeasureSize);
        return container;
      }
    }

    /// <summary>
    /// Reuses a realized container found through its item, and generates one otherwise. Returns
    /// null for an index outside the items.
    /// </summary>
    internal C1TreeViewItem ContainerFromIndex(int index)
    {
      var itemCount = this.Owner.Items.Count;
      if (index < 0 || index > itemCount - 1)
      {
        return null;
      }
      var item = this.Owner.Items[index];
      var container = this.GeneratorForPanel.ContainerFromItem(item);
      return container != null ? (C1TreeViewItem)container : this.CreateContainerByIndex(index);
    }

    protected override System.Windows.Size MeasureOverride(System.Windows.Size availableSize)
    {
      if (this.Owner == null || TreeView == null)
      {
        return default(System.Windows.Size);
      }

      var item = this.Owner as C1TreeViewItem;
      // A collapsed item's panel reports zero size, so it takes no space in its parent.
      if (item != null && !item.IsExpanded)
      {
        return default(System.Windows.Size);
      }

      var treeView = this.Owner as C1TreeView;
      var panel = treeView != null ? treeView.Panel : item.Panel;

      _viewport.Dimensions = System.Windows.Rect.Empty;
      if (this.ScrollViewer != null)
      {
        var left = 0d;
        var top = 0d;
        var height = this.ScrollViewer.ActualHeight;
        var width = this.ScrollViewer.ActualWidth;

        // A scroll viewer of zero size has not been laid out yet, so nothing is realized.
        if (height == 0 || width == 0)
        {
          return default(System.Windows.Size);
        }

        this.InitialDefaultValue();

        if (this.OrignialTable == null || this.OrignialTable.Length == 0)
        {
          return default(System.Windows.Size);
        }

        // The root panel uses the scroll offsets as they are. A nested panel subtracts its own
        // distance from the content top, so an offset of 500 for a panel that starts at 100 gives
        // a viewport top of 400 in its own coordinates.
        if (treeView != null)
        {
          left = this.ScrollViewer.HorizontalOffset;
          top = this.ScrollViewer.VerticalOffset;
        }
        else
        {
          left = this.ScrollViewer.HorizontalOffset;
          var minus = 0d;
          GetHeightRelativeToScrollView(this, ref minus);
          top = this.ScrollViewer.VerticalOffset - minus;
        }
        _viewport.Dimensions = new System.Windows.Rect(left, top, width, height);
      }

      // The normal path widens the viewport by ViewportGap before mapping its edges to indexes. A
      // pending bring-into-view takes the precomputed range instead.
      if (!_isBringIntoView)
      {
        this.CalculateItemsInViewport(this.AugmentViewport(_viewport.Dimensions, ViewportGap), out _firstVisibleIndex,
          out _lastVisibleIndex);
        _viewport.FirstVisibleIndex = _firstVisibleIndex;
        _viewport.LastVisibleIndex = _lastVisibleIndex;
      }
      else
      {
        _firstVisibleIndex = _bringIntoViewFirstIndex;
        _lastVisibleIndex = _bringIntoViewLastIndex;
        _viewport.FirstVisibleIndex = _firstVisibleIndex;
        _viewport.LastVisibleIndex = _lastVisibleIndex;
      }

      // Dropping containers outside the new range before generating keeps only rows inside that
      // range as children.
      this.RecycleContainers();

      var childrenCollection = this.Children;
      var generatorPosition = this.ItemContainerGenerator.GeneratorPositionFromIndex(_firstVisibleIndex);
      using (this.ItemContainerGenerator.StartAt(generatorPosition,
                 System.Windows.Controls.Primitives.GeneratorDirection.Forward, true))
      {
        // The upper bound is clamped to the last item, because the computed range can run past the
        // item count.
        for (var itemIndex = _firstVisibleIndex;
             itemIndex <= Math.Min(this.Owner.Items.Count - 1, _lastVisibleIndex);
             itemIndex++)
        {
          var isNewlyRealized = false;
          if (this.ItemContainerGenerator.GenerateNext(out isNewlyRealized) is not System.Windows.UIElement child)
          {
            continue;
          }

          var container = child as C1TreeViewItem;
          if (!container.IsPrepared)
          {
            this.AddInternalChild(child);
            this.ItemContainerGenerator.PrepareItemContainer(child);
            this.AfterItemPrepared(container);
          }
          child.Measure(MeasureSize);
          container.UpdateViewport();
          // Writes the measured height into the table. Passing IsExpanded as isUpdate forces the
          // write for expanded items, whose height includes their children.
          this.AfterItemMeasure(itemIndex, child.DesiredSize, container.IsExpanded);

          // With virtualization on and no pending bring-into-view, realization stops at the first
          // row whose table length exceeds the viewport bottom, and that row becomes the last
          // visible index.
          if (!_isBringIntoView && TreeView.IsVirtualizing)
          {
            if (this.ScrollingTable.GetLength(itemIndex) > _viewport.Dimensions.Y + _viewport.Dimensions.Height)
            {
              _viewport.LastVisibleIndex = itemIndex;
              _lastVisibleIndex = itemIndex;
              break;
            }
          }
        }
      }

      // A second pass removes rows beyond a range that the cutoff shortened, then drops children
      // the generator no longer maps to any item.
      this.RecycleContainers();
      this.RemoveOrphanChildren();

      if (!this.Owner.Items.IsEmpty)
      {
        return this.CalculateExtentSize();
      }

      return default(System.Windows.Size);
    }

    /// <summary>
    /// Places each realized child at its table offset with its table height, so rows stack even
    /// though only some of them are realized. The width is finalSize, or the child's desired width
    /// when finalSize is infinite.
    /// </summary>
    protected override System.Windows.Size ArrangeOverride(System.Windows.Size finalSize)
    {
      var width = finalSize.Width;
      foreach (System.Windows.UIElement element in this.Children)
      {
        var index = this.GeneratorForPanel.IndexFromContainer(element);
        if (index >= 0)
        {
          var offset = ScrollingTable.FindByIndex(index).Offset;
          var childWidth = double.IsInfinity(width) ? element.DesiredSize.Width : width;
          var height = ScrollingTable.GetLength(index);
          var childRect = new System.Windows.Rect(0, (offset), childWidth, height);
          element.Arrange(childRect);
        }
      }

      return finalSize;
    }

    protected virtual System.Windows.Size CalculateExtentSize()
    {
      // The extent is the widest measured width by the sum of all row heights, realized or not.
      var result = new System.Windows.Size(this.NonScrollingLength, ScrollingTable.TotalLength());
      return new System.Windows.Size(result.Width, result.Height);
    }

    /// <summary>
    /// The row height is the desired height unless MeasureSize gives a finite one. The table is
    /// written only when the height changed or isUpdate is set, and the width only ever grows
    /// NonScrollingLength.
    /// </summary>
    protected virtual void AfterItemMeasure(int index, System.Windows.Size desiredSize, bool isUpdate)
    {
      var width = double.IsInfinity(this.MeasureSize.Width) ? desiredSize.Width : this.MeasureSize.Width;
      var height = double.IsInfinity(this.MeasureSize.Height) ? desiredSize.Height : this.MeasureSize.Height;

      if (isUpdate || ScrollingTable.GetLength(index) != height)
      {
        ScrollingTable.Update(index, height);
      }

      var result = Math.Max(this.NonScrollingLength, width);
      if (result != this.NonScrollingLength)
      {
        this.NonScrollingLength = result;
      }
    }

    protected override void OnClearChildren()
    {
      this.Refresh();
    }

    /// <summary>
    /// Iterates backward so removing a child does not shift the ones still to be visited. A child
    /// is removed when the generator has no index for it or its index falls outside the viewport's
    /// range.
    /// </summary>
    private void RecycleContainers()
    {
      for (var i = this.Children.Count - 1; i >= 0; i--)
      {
        var child = this.Children[i];
        var index = this.GeneratorForPanel.IndexFromContainer(child);
        if (index == -1 || index < _viewport.FirstVisibleIndex || index > _viewport.LastVisibleIndex)
        {
          this.BeforeItemRecycled(child as C1TreeViewItem);
          this.ItemContainerGenerator.GeneratorPositionFromIndex(index);
          this.RemoveInternalChildRange(i, 1);
        }
      }
    }

    private void RemoveOrphanChildren()
    {
      for (var i = this.Children.Count - 1; i >= 0; i--)
      {
        var child = this.Children[i];

        if (this.GeneratorForPanel.IndexFromContainer(child) == -1)
        {
          this.RemoveInternalChildRange(i, 1);
        }
      }
    }

    /// <summary>
    /// Grows the rectangle by rate times its height at both top and bottom and keeps its left and
    /// right edges.
    /// </summary>
    private System.Windows.Rect AugmentViewport(System.Windows.Rect viewport, double rate)
    {
      var top = viewport.Top - viewport.Height * rate;
      var bottom = viewport.Bottom + viewport.Height * rate;
      return new System.Windows.Rect(new System.Windows.Point(viewport.Left, top),
        new System.Windows.Point(viewport.Right, bottom));
    }

    internal void CalculateItemsInViewport(
      System.Windows.Rect viewport,
      out int firstIndex,
      out int lastIndex)
    {
      // Only the vertical position matters in GetIndexAt, so the left and right coordinates have
      // no effect.
      firstIndex = this.GetIndexAt(new System.Windows.Point(viewport.Left, viewport.Top));
      lastIndex = this.GetIndexAt(new System.Windows.Point(viewport.Right, viewport.Bottom));
    }

    /// <summary>
    /// Returns -1 when there are no items. Otherwise the table maps y, minus the top padding, to a
    /// row index, which is clamped to 0 through count - 1, so a negative top from an augmented
    /// viewport gives 0.
    /// </summary>
    public virtual int GetIndexAt(System.Windows.Point point)
    {
      var itemsCount = this.Owner.Items.Count;
      if (itemsCount <= 0)
      {
        return -1;
      }

      return Math.Max(0, Math.Min(itemsCount - 1, ScrollingTable.FindByLength(point.Y - Padding.Top).Index));
    }

    /// <summary>
    /// Clears the height table, viewport, cached sizes and width, then detaches every child,
    /// clearing IsPrepared, and calls RemoveAll on the owner's generator so every container is
    /// generated again. _originalTable is kept.
    /// </summary>
    public void Refresh()
    {
      this._table = null;
      this._viewport.FirstVisibleIndex = -1;
      this._viewport.LastVisibleIndex = -1;
      this._viewport.Dimensions = System.Windows.Rect.Empty;
      this._firstItemDesiredSize = null;
      this.NonScrollingLength = 0;
      this.InvalidateMeasure();
      if (this.Owner.ItemContainerGenerator != null)
      {
        for (var idx = this.Children.Count - 1; idx >= 0; idx--)
        {
          var child = this.Children[idx] as C1TreeViewItem;
          this.BeforeItemRecycled(child);
          this.RemoveInternalChildRange(idx, 1);
          var index = this.GeneratorForPanel.IndexFromContainer(child);
          this.ItemContainerGenerator.GeneratorPositionFromIndex(index);
        }

        ((System.Windows.Controls.Primitives.IItemContainerGenerator)this.Owner.ItemContainerGenerator).RemoveAll();
      }
    }

    /// <summary>
    /// Returns a vertical position in the scroll content by adding, for each ancestor, its header
    /// height plus its offset in its hosting panel, then the item's own offset. With isUp, the
    /// previous visible node's header height is subtracted. Otherwise the item's header height and
    /// the next visible node's header height are added. Example: a parent at offset 40 with header
    /// 20 and a child at offset 60 give 120, or 100 with isUp and a 20-high previous node.
    /// </summary>
    internal double GetItemPosition(C1TreeViewItem item, bool isUp = true)
    {
      double result;
      if (!isUp)
      {
        var minus = item.GetHeaderSize();
        result = minus.Height;
      }
      else
      {
        result = 0;
      }

      var parent = item.ParentItem;
      if (parent == null)
      {
        result = result + ScrollingTable.FindByIndex(item.Index).Offset;
      }
      else
      {
        while (parent != null)
        {
          result = result + parent.GetHeaderSize().Height;
          var panel = this.GetPanelByItem(parent);
          if (panel != null)
          {
            result = result + panel.ScrollingTable.FindByIndex(parent.Index).Offset;
          }
          parent = parent.ParentItem;
        }

        var selfPanel = this.GetPanelByItem(item);
        if (selfPanel != null)
        {
          result = result + selfPanel.ScrollingTable.FindByIndex(item.Index).Offset;
        }
      }

      if (isUp)
      {
        if (item.PrevVisibleNode != null)
        {
          result = result - item.PrevVisibleNode.GetHeaderSize().Height;
        }
      }
      else
      {
        if (item.NextVisibleNode != null)
        {
          result = result + item.NextVisibleNode.GetHeaderSize().Height;
        }
      }
      return result;
    }
  }

  /// <summary>
  /// Holds the rectangle and visible index range recorded by the owning panel's latest measure or
  /// refresh.
  /// </summary>
  internal class C1TreeViewViewport : System.ComponentModel.INotifyPropertyChanged
  {
    private C1TreeViewPanel _panel;

    internal C1TreeViewViewport(C1TreeViewPanel panel)
    {
      this._panel = panel;
    }

    public System.Windows.Rect Dimensions { get; internal set; }

    public int FirstVisibleIndex { get; internal set; }

    public int LastVisibleIndex { get; internal set; }

    public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

    protected void RaisePropertyChanged(string propertyName)
    {
      if (this.PropertyChanged == null)
        return;
      this.PropertyChanged(this,
        new System.ComponentModel.PropertyChangedEventArgs(propertyName));
    }
  }
}

namespace C1.WPF.TreeView
{
  public enum AutoScrollMode
  {
    Vertical,
    Both,
    None
  }
}

namespace C1.WPF.Core
{
  /// <summary>
  /// Expand mode in C1TreeView.
  /// </summary>
  public enum TreeViewExpandMode
  {
    /// <summary>Only one node may be expanded at any time.</summary>
    Single,
    /// <summary>Any nodes may be expanded at any time.</summary>
    Multiple
  }
}

namespace C1.WPF.TreeView
{
  /// <summary>
  /// Records which way BringIndexIntoView grew the range. None means no pending movement, which
  /// descendant panels test for.
  /// </summary>
  internal enum ScrollingDirection
  {
    None,
    Up,
    Down
  }
}

namespace C1.WPF.TreeView
{
  /// <summary>
  /// Specify the drop actions when drag and drop.
  /// </summary>
  public enum DropAction
  {
    /// <summary> No action is specified while drag and drop.</summary>
    None,
    /// <summary> The data is moved from drag source to drop target.</summary>
    Move,
    /// <summary> The data is copied from drag source to drop target.</summary>
    Copy
  }
}

namespace C1.WPF.TreeView
{
  /// <summary>
  /// Operations a summing table needs over T: an identity value, the sum of two values and an
  /// ordering.
  /// </summary>
  [SmartAssembly.Attributes.DoNotObfuscateType]
  internal interface IAggregator<T>
  {
    T Zero();

    T Sum(T left, T right);

    int Compare(T x, T y);
  }
}

namespace C1.WPF.TreeView
{
  /// <summary>
  /// Pairs a row index with a summed offset. In this panel, FindByIndex supplies Offset and
  /// FindByLength supplies Index.
  /// </summary>
  [SmartAssembly.Attributes.DoNotObfuscateType]
  internal struct IndexOffset<T>
  {
    public int Index;

    public T Offset;
  }
}


namespace C1.WPF.TreeView
{
  internal enum ItemPosition
  {
    Normal,
    Exclusive,
    Root,
    Last,
  }
}
namespace C1.WPF.TreeView
{
  /// <summary>
  /// Represents the method that will handle the <see cref="TreeView.SelectionChanging"/> event of the <see cref="C1TreeView"/> class.
  /// </summary>
  /// <param name="source">The source of the event.</param>
  /// <param name="e">A <see cref="SelectionChangingEventArgs"/> object that contains the event data.</param>
  public delegate void SelectionChangingEventHandler(object source, SelectionChangingEventArgs e);
}
