// Stand-in for base controls of the control vendor's core library (C1.WPF.Core): small WPF
// classes with the members the accordion and tree view call.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace C1.WPF.Core
{
    /// <summary>A dependency object's value access.</summary>
    public interface IDependencyObject
    {
        object GetValue(DependencyProperty dp);
        void SetValue(DependencyProperty dp, object value);
    }

    /// <summary>How items of a list or tree are selected.</summary>
    public enum C1SelectionMode
    {
        /// <summary>Nothing can be selected.</summary>
        None,
        /// <summary>One item at a time.</summary>
        Single,
        /// <summary>Each click adds or removes an item.</summary>
        Multiple,
        /// <summary>One item; Ctrl adds or removes one, Shift adds a range.</summary>
        Extended,
        /// <summary>One item, and one checked item in the whole tree.</summary>
        Tree
    }

    /// <summary>A headered items control that can be disposed.</summary>
    public class C1HeaderedItemsControl : HeaderedItemsControl, IDisposable
    {
        public bool IsDisposed { get; private set; }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            IsDisposed = true;
        }
    }

    /// <summary>
    /// A headered items control whose containers are presenters of the same kind, forming a tree:
    /// each container knows the presenter it belongs to and, through it, the root.
    /// </summary>
    public class C1HierarchicalPresenter : C1HeaderedItemsControl
    {
        /// <summary>Presenter whose item this presenter displays; null for the root or a detached one.</summary>
        public C1HierarchicalPresenter ParentPresenter { get; private set; }

        /// <summary>Data item this presenter displays, or null when it is its own item.</summary>
        public object DataItem { get; private set; }

        /// <summary>Topmost presenter of the tree; null while this presenter is detached.</summary>
        public C1HierarchicalPresenter RootPresenter
        {
            get { return ParentPresenter == null ? null : (ParentPresenter.RootPresenter ?? ParentPresenter); }
        }

        /// <summary>Items of the parent presenter, among which this presenter's item stands.</summary>
        public ItemCollection ParentCollection
        {
            get { return ParentPresenter?.Items; }
        }

        public event EventHandler<ItemPreparedEventArgs> ItemPrepared;
        public event EventHandler<ItemPreparedEventArgs> ItemCleared;

        /// <summary>Joins this presenter to its parent presenter.</summary>
        public void InitializePresenter(object item, C1HierarchicalPresenter parent)
        {
            DataItem = item;
            ParentPresenter = parent;
        }

        /// <summary>Container of an item: the item itself when it is its own container.</summary>
        public DependencyObject GetContainer(object item)
        {
            if (IsItemItsOwnContainerOverride(item))
            {
                return item as DependencyObject;
            }
            return ItemContainerGenerator.ContainerFromItem(item);
        }

        /// <summary>
        /// Containers of this presenter and its siblings, in item order, null where an item has none.
        /// </summary>
        public List<T> GetParentContainers<T>() where T : class
        {
            if (ParentPresenter == null)
            {
                return new List<T>();
            }
            return ParentPresenter.Items.Cast<object>().Select(item => ParentPresenter.GetContainer(item) as T).ToList();
        }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            (element as C1HierarchicalPresenter)?.InitializePresenter(element == item ? null : item, this);
            OnItemPrepared(new ItemPreparedEventArgs(element, item));
        }

        protected override void ClearContainerForItemOverride(DependencyObject element, object item)
        {
            base.ClearContainerForItemOverride(element, item);
            OnItemCleared(new ItemPreparedEventArgs(element, item));
        }

        protected internal virtual void OnItemPrepared(ItemPreparedEventArgs e)
        {
            ItemPrepared?.Invoke(this, e);
        }

        protected internal virtual void OnItemCleared(ItemPreparedEventArgs e)
        {
            ItemCleared?.Invoke(this, e);
        }

        protected override void OnHeaderChanged(object oldHeader, object newHeader)
        {
            base.OnHeaderChanged(oldHeader, newHeader);
            OnHeaderChanged();
        }

        /// <summary>Called when the header changes.</summary>
        protected virtual void OnHeaderChanged()
        {
        }
    }

    /// <summary>A toggle button that can be disposed.</summary>
    public class C1ToggleButton : ToggleButton, IDisposable
    {
        public void Dispose()
        {
        }
    }

    /// <summary>A check box that can be disposed.</summary>
    public class C1CheckBox : CheckBox, IDisposable
    {
        public void Dispose()
        {
        }
    }

    /// <summary>A border with padding, as a control so that it can be styled.</summary>
    public class C1Border : ContentControl
    {
        static C1Border()
        {
            var border = new FrameworkElementFactory(typeof(Border));
            border.SetValue(Border.BackgroundProperty, new TemplateBindingExtension(BackgroundProperty));
            border.SetValue(Border.BorderBrushProperty, new TemplateBindingExtension(BorderBrushProperty));
            border.SetValue(Border.BorderThicknessProperty, new TemplateBindingExtension(BorderThicknessProperty));
            border.SetValue(Border.PaddingProperty, new TemplateBindingExtension(PaddingProperty));
            border.AppendChild(new FrameworkElementFactory(typeof(ContentPresenter)));
            var template = new ControlTemplate(typeof(C1Border)) { VisualTree = border };
            template.Seal();
            // Its own style key, so that no content control style replaces this template.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(C1Border), new FrameworkPropertyMetadata(typeof(C1Border)));
            TemplateProperty.OverrideMetadata(typeof(C1Border), new FrameworkPropertyMetadata(template));
        }
    }

    /// <summary>A vector icon: a geometry drawn in a square of the given size.</summary>
    public class C1IconTemplate
    {
        public C1IconTemplate(Geometry data)
        {
            Data = data;
        }

        public Geometry Data { get; }

        /// <summary>A chevron pointing down.</summary>
        public static C1IconTemplate ChevronDown { get; } = new C1IconTemplate(Geometry.Parse("M 0,0 L 4,4 L 8,0"));
    }

    /// <summary>Checks shared by the views.</summary>
    public static class C1View
    {
        /// <summary>A corner radius is valid when every corner is finite and not negative.</summary>
        public static bool OnValidateCornerRadius(object value)
        {
            if (!(value is CornerRadius r))
            {
                return false;
            }
            return new[] { r.TopLeft, r.TopRight, r.BottomRight, r.BottomLeft }.All(c => c >= 0 && !double.IsInfinity(c) && !double.IsNaN(c));
        }
    }
}
