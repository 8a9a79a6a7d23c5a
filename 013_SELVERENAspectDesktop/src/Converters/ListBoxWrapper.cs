using System;
using System.Collections;
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Converters
{
    /// <summary>
    /// Implementation of the IListBox interface to be used with MVVM for ListBox interaction.
    /// </summary>
    public class ListBoxWrapper : IListBox
    {
        /// <summary>
        /// The <see cref="System.Windows.Controls.ListBox"/> this class is instantiated with.
        /// </summary>
        private readonly ListBox _listBox;

        /// <summary>
        /// Instantiates the <see cref="ListBoxWrapper"/> that wraps the given <see cref="ListBox"/>.
        /// </summary>
        /// <param name="listbox"><see cref="System.Windows.Controls.ListBox"/> that this instance will wrap.</param>
        /// <exception cref="ArgumentNullException">
        /// if listbox is null.
        /// </exception>
        public ListBoxWrapper(ListBox listbox)
        {
            if (listbox == null)
            {
                throw new ArgumentNullException("listbox");
            }

            _listBox = listbox;
        }

        /// <summary>
        /// Scrolls the given item into view.
        /// </summary>
        /// <param name="item">Item to scroll into view.</param>
        public void ScrollIntoView(object item)
        {
            _listBox.ScrollIntoView(item);
        }

        /// <summary>
        /// Gets the currently selected items.
        /// </summary>
        public IList SelectedItems
        {
            get { return _listBox.SelectedItems; }
        }

        /// <summary>
        /// Gets the currently selected item.
        /// </summary>
        public object SelectedItem
        {
            get { return _listBox.SelectedItem; }
        }

        /// <summary>
        /// Gets or sets the selection mode that describes how many items from this
        /// list can be selected, and how to select more than a single item.
        /// </summary>
        public SelectionMode SelectionMode
        {
            get { return _listBox.SelectionMode; }
            set { _listBox.SelectionMode = value; }
        }

        /// <summary>
        /// Selects all items in this listbox.
        /// </summary>
        public void SelectAll()
        {
            _listBox.SelectAll();
        }

        /// <summary>
        /// Removes the selection on all selected items.
        /// </summary>
        public void UnselectAll()
        {
            _listBox.UnselectAll();
        }

        /// <summary>
        /// Attaches <see cref="SelectionChangedEventHandler"/> delegates to this listboxes SelectionChanged event.
        /// </summary>
        public event SelectionChangedEventHandler SelectionChanged
        {
            // Handlers are attached to the ListBox itself, so they stay registered with it even
            // after the wrapper is dropped.
            add { _listBox.SelectionChanged += value; }
            remove { _listBox.SelectionChanged -= value; }
        }

        /// <summary>
        /// Gets the collection used to generate content for this listbox.
        /// </summary>
        public IEnumerable ItemsSource
        {
            get { return _listBox.ItemsSource; }
        }
    }
}
