// Stand-in for DevExpress WPF controls 12.2 (DevExpress.Xpf.Bars): bar items, their links and the
// bar manager that owns them. Plain: items hold their content, state and command; a click runs the
// command and raises ItemClick; links name their item.
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;

namespace DevExpress.Xpf.Bars
{
    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);

    public class ItemClickEventArgs : RoutedEventArgs
    {
        public ItemClickEventArgs(BarItem item, BarItemLink link)
        {
            Item = item;
            Link = link;
        }

        public BarItem Item { get; private set; }

        public BarItemLink Link { get; private set; }
    }

    public abstract class BarItem : FrameworkContentElement
    {
        public static readonly DependencyProperty ContentProperty =
            DependencyProperty.Register("Content", typeof(object), typeof(BarItem), new PropertyMetadata(null));

        public static readonly DependencyProperty IsVisibleProperty =
            DependencyProperty.Register("IsVisible", typeof(bool), typeof(BarItem), new PropertyMetadata(true));

        public static readonly DependencyProperty IsEnabledProperty =
            DependencyProperty.Register("IsEnabled", typeof(bool), typeof(BarItem), new PropertyMetadata(true));

        public static readonly DependencyProperty CommandProperty =
            DependencyProperty.Register("Command", typeof(ICommand), typeof(BarItem), new PropertyMetadata(null));

        public static readonly DependencyProperty CommandParameterProperty =
            DependencyProperty.Register("CommandParameter", typeof(object), typeof(BarItem), new PropertyMetadata(null));

        public static readonly DependencyProperty GlyphProperty =
            DependencyProperty.Register("Glyph", typeof(ImageSource), typeof(BarItem), new PropertyMetadata(null));

        public static readonly DependencyProperty LargeGlyphProperty =
            DependencyProperty.Register("LargeGlyph", typeof(ImageSource), typeof(BarItem), new PropertyMetadata(null));

        public event ItemClickEventHandler ItemClick;

        public object Content
        {
            get { return GetValue(ContentProperty); }
            set { SetValue(ContentProperty, value); }
        }

        public bool IsVisible
        {
            get { return (bool)GetValue(IsVisibleProperty); }
            set { SetValue(IsVisibleProperty, value); }
        }

        public new bool IsEnabled
        {
            get { return (bool)GetValue(IsEnabledProperty); }
            set { SetValue(IsEnabledProperty, value); }
        }

        public ICommand Command
        {
            get { return (ICommand)GetValue(CommandProperty); }
            set { SetValue(CommandProperty, value); }
        }

        public object CommandParameter
        {
            get { return GetValue(CommandParameterProperty); }
            set { SetValue(CommandParameterProperty, value); }
        }

        public ImageSource Glyph
        {
            get { return (ImageSource)GetValue(GlyphProperty); }
            set { SetValue(GlyphProperty, value); }
        }

        public ImageSource LargeGlyph
        {
            get { return (ImageSource)GetValue(LargeGlyphProperty); }
            set { SetValue(LargeGlyphProperty, value); }
        }

        /// <summary>Clicks the item: raises ItemClick and runs its command when the command allows it.</summary>
        public virtual void PerformClick(BarItemLink link = null)
        {
            if (!IsEnabled)
            {
                return;
            }

            var handler = ItemClick;
            if (handler != null)
            {
                handler(this, new ItemClickEventArgs(this, link));
            }

            var command = Command;
            if (command != null && command.CanExecute(CommandParameter))
            {
                command.Execute(CommandParameter);
            }
        }
    }

    public class BarButtonItem : BarItem
    {
    }

    public class BarCheckItem : BarItem
    {
        public static readonly DependencyProperty IsCheckedProperty =
            DependencyProperty.Register("IsChecked", typeof(bool?), typeof(BarCheckItem),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));

        public bool? IsChecked
        {
            get { return (bool?)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        public override void PerformClick(BarItemLink link = null)
        {
            if (IsEnabled)
            {
                IsChecked = IsChecked != true;
            }
            base.PerformClick(link);
        }
    }

    public class BarSplitButtonItem : BarButtonItem
    {
        public static readonly DependencyProperty PopupControlProperty =
            DependencyProperty.Register("PopupControl", typeof(object), typeof(BarSplitButtonItem), new PropertyMetadata(null));

        public object PopupControl
        {
            get { return GetValue(PopupControlProperty); }
            set { SetValue(PopupControlProperty, value); }
        }
    }

    public class BarStaticItem : BarItem
    {
    }

    /// <summary>
    /// BarItemName is never resolved here; in the real library it names the item the link shows.
    /// </summary>
    public class BarItemLink : FrameworkContentElement
    {
        public string BarItemName { get; set; }
    }

    public class BarButtonItemLink : BarItemLink
    {
    }

    public class BarCheckItemLink : BarItemLink
    {
    }

    public class BarSplitButtonItemLink : BarItemLink
    {
    }

    public class BarStaticItemLink : BarItemLink
    {
    }

    /// <summary>
    /// Items are only kept in a list here; the real manager puts them on bars and menus through
    /// links.
    /// </summary>
    public class BarManager : ContentControl
    {
        private readonly ObservableCollection<BarItem> _items = new ObservableCollection<BarItem>();

        public ObservableCollection<BarItem> Items
        {
            get { return _items; }
        }
    }

    [ContentProperty("Content")]
    public class PopupControlContainer : ContentControl
    {
    }

    /// <summary>
    /// ItemLinks are held but become no menu entries, so the menu shows nothing, unlike the real
    /// PopupMenu, which shows an entry per link.
    /// </summary>
    [ContentProperty("ItemLinks")]
    public class PopupMenu : ContextMenu
    {
        private readonly ObservableCollection<BarItemLink> _itemLinks = new ObservableCollection<BarItemLink>();

        public ObservableCollection<BarItemLink> ItemLinks
        {
            get { return _itemLinks; }
        }
    }
}
