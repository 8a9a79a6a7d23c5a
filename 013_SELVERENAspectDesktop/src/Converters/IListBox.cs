/*
 * Exposes a list box's selection, selection mode, scrolling and items source, using the WPF
 * SelectionMode and SelectionChangedEventHandler types.
 */
using System.Collections;
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Converters
{
	public interface IListBox
	{
		IList SelectedItems { get; }
		object SelectedItem { get; }

		SelectionMode SelectionMode { get; set; }

		void ScrollIntoView(object item);
		void SelectAll();
		void UnselectAll();

		event SelectionChangedEventHandler SelectionChanged;
		IEnumerable ItemsSource { get; }
	}
}
