// Stand-in for DevExpress WPF controls 12.2 (DevExpress.Xpf.Ribbon): the ribbon window, ribbon,
// its page categories, pages and groups, button groups and the status bar. Plain containers of the
// links they are given.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;

namespace DevExpress.Xpf.Ribbon
{
    public class DXRibbonWindow : DXWindow
    {
    }

    [ContentProperty("Categories")]
    public class RibbonControl : Control
    {
        private readonly ObservableCollection<RibbonPageCategoryBase> _categories = new ObservableCollection<RibbonPageCategoryBase>();

        public ObservableCollection<RibbonPageCategoryBase> Categories
        {
            get { return _categories; }
        }
    }

    [ContentProperty("Pages")]
    public abstract class RibbonPageCategoryBase : FrameworkContentElement
    {
        private readonly ObservableCollection<RibbonPage> _pages = new ObservableCollection<RibbonPage>();

        public ObservableCollection<RibbonPage> Pages
        {
            get { return _pages; }
        }
    }

    public class RibbonDefaultPageCategory : RibbonPageCategoryBase
    {
    }

    public class RibbonPageCategory : RibbonPageCategoryBase
    {
        public string Caption { get; set; }
    }

    [ContentProperty("Groups")]
    public class RibbonPage : FrameworkContentElement
    {
        private readonly ObservableCollection<RibbonPageGroup> _groups = new ObservableCollection<RibbonPageGroup>();

        public static readonly DependencyProperty IsSelectedProperty =
            DependencyProperty.Register("IsSelected", typeof(bool), typeof(RibbonPage), new PropertyMetadata(false));

        public string Caption { get; set; }

        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        public ObservableCollection<RibbonPageGroup> Groups
        {
            get { return _groups; }
        }
    }

    [ContentProperty("ItemLinks")]
    public class RibbonPageGroup : FrameworkContentElement
    {
        private readonly ObservableCollection<BarItemLink> _itemLinks = new ObservableCollection<BarItemLink>();

        public static readonly DependencyProperty IsVisibleProperty =
            DependencyProperty.Register("IsVisible", typeof(bool), typeof(RibbonPageGroup), new PropertyMetadata(true));

        public string Caption { get; set; }

        public bool IsVisible
        {
            get { return (bool)GetValue(IsVisibleProperty); }
            set { SetValue(IsVisibleProperty, value); }
        }

        public ObservableCollection<BarItemLink> ItemLinks
        {
            get { return _itemLinks; }
        }
    }

    [ContentProperty("ItemLinks")]
    public class BarButtonGroup : BarItem
    {
        private readonly ObservableCollection<BarItemLink> _itemLinks = new ObservableCollection<BarItemLink>();

        public ObservableCollection<BarItemLink> ItemLinks
        {
            get { return _itemLinks; }
        }
    }

    public class BarButtonGroupLink : BarItemLink
    {
    }

    public class RibbonStatusBarControl : Control
    {
        private readonly ObservableCollection<BarItemLink> _leftItems = new ObservableCollection<BarItemLink>();
        private readonly ObservableCollection<BarItemLink> _rightItems = new ObservableCollection<BarItemLink>();

        public ObservableCollection<BarItemLink> LeftItems
        {
            get { return _leftItems; }
        }

        public ObservableCollection<BarItemLink> RightItems
        {
            get { return _rightItems; }
        }
    }
}
