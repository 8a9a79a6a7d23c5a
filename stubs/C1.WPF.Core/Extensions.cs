// Stand-in for helper classes of the control vendor's core library (C1.WPF.Core): dependency
// property registration, bindings and visual-tree walks as the accordion and tree view call them.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;

namespace C1.WPF.Core
{
    public static class DependencyPropertyEx
    {
        /// <summary>Registers a dependency property with typed coerce and change callbacks.</summary>
        /// <param name="name">Property name.</param>
        /// <param name="defaultValue">Default value.</param>
        /// <param name="fCoerce">Coerces a value set on an owner, or null.</param>
        /// <param name="fOnChanged">Called with the owner, the old and the new value after a change, or null.</param>
        /// <param name="validate">Rejects invalid values, or null.</param>
        /// <param name="inherits">The value is inherited down the element tree.</param>
        public static DependencyProperty Register<TOwner, TValue>(string name, TValue defaultValue,
            Func<TOwner, TValue, TValue> fCoerce = null, Action<TOwner, TValue, TValue> fOnChanged = null,
            ValidateValueCallback validate = null, bool inherits = false) where TOwner : DependencyObject
        {
            var metadata = new FrameworkPropertyMetadata(defaultValue,
                inherits ? FrameworkPropertyMetadataOptions.Inherits : FrameworkPropertyMetadataOptions.None,
                fOnChanged == null ? null : new PropertyChangedCallback((d, e) => fOnChanged((TOwner)d, (TValue)e.OldValue, (TValue)e.NewValue)),
                fCoerce == null ? null : new CoerceValueCallback((d, v) => fCoerce((TOwner)d, (TValue)v)));
            return DependencyProperty.Register(name, typeof(TValue), typeof(TOwner), metadata, validate);
        }
    }

    public static class BindingEx
    {
        /// <summary>Points a binding at a property of a source, named by an expression.</summary>
        public static Binding From<T, TV>(Binding binding, T source, Expression<Func<T, TV>> property, IValueConverter converter)
        {
            var names = new List<string>();
            var body = property.Body is UnaryExpression conversion ? conversion.Operand : property.Body;
            for (var member = body as MemberExpression; member != null; member = member.Expression as MemberExpression)
            {
                names.Insert(0, member.Member.Name);
            }
            binding.Source = source;
            binding.Path = new PropertyPath(string.Join(".", names));
            binding.Converter = converter;
            return binding;
        }

        /// <summary>Binds a property of the element to a property of a source object.</summary>
        public static BindingExpressionBase SetBinding(this FrameworkElement element, DependencyProperty property, object source, string path,
            BindingMode mode = BindingMode.Default, IValueConverter converter = null, bool notifyOnTargetUpdated = false)
        {
            return element.SetBinding(property, new Binding(path)
            {
                Source = source,
                Mode = mode,
                Converter = converter,
                NotifyOnTargetUpdated = notifyOnTargetUpdated
            });
        }
    }

    public static class FrameworkElementEx
    {
        /// <summary>Takes the element out of the panel, content or items that hold it.</summary>
        public static void RemoveFromParent(FrameworkElement element)
        {
            var parent = element.Parent ?? VisualTreeHelper.GetParent(element);
            switch (parent)
            {
                case Panel panel:
                    panel.Children.Remove(element);
                    break;
                case ContentControl content when content.Content == element:
                    content.Content = null;
                    break;
                case ContentPresenter presenter when presenter.Content == element:
                    presenter.Content = null;
                    break;
                case Decorator decorator when decorator.Child == element:
                    decorator.Child = null;
                    break;
                case ItemsControl items:
                    items.Items.Remove(element);
                    break;
            }
        }
    }

    public static class ItemsControlEx
    {
        /// <summary>
        /// The panel that hosts the control's items, found in its visual tree; null when the
        /// template has none yet. With applyTemplate, templates are applied on the way so that
        /// the panel gets made.
        /// </summary>
        public static Panel GetItemsHost(this ItemsControl control, bool applyTemplate)
        {
            if (applyTemplate)
            {
                control.ApplyTemplate();
            }
            return FindItemsHost(control, control, applyTemplate);
        }

        private static Panel FindItemsHost(ItemsControl owner, DependencyObject node, bool applyTemplate)
        {
            for (var i = 0; i < VisualTreeHelper.GetChildrenCount(node); i++)
            {
                var child = VisualTreeHelper.GetChild(node, i);
                if (child is Panel panel && panel.IsItemsHost && ItemsControl.GetItemsOwner(panel) == owner)
                {
                    return panel;
                }
                if (child is ItemsControl)
                {
                    // Another control's items.
                    continue;
                }
                if (applyTemplate && child is ItemsPresenter presenter)
                {
                    presenter.ApplyTemplate();
                }
                var found = FindItemsHost(owner, child, applyTemplate);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>Containers of the control's items that are of type T, in item order.</summary>
        public static List<T> ToList<T>(this ItemsControl control) where T : class
        {
            return control.Items.Cast<object>()
                .Select(item => item as T ?? control.ItemContainerGenerator.ContainerFromItem(item) as T)
                .Where(container => container != null)
                .ToList();
        }
    }

    public static class UIElementEx
    {
        /// <summary>Captures the mouse to the element; false when it cannot.</summary>
        public static bool TryCaptureMouse(UIElement element)
        {
            return element.CaptureMouse();
        }
    }

    public static class VisualStateManagerEx
    {
        /// <summary>Moves a control, or an element with its own state groups, to a state.</summary>
        public static bool GoToState(FrameworkElement element, string stateName, bool useTransitions)
        {
            return element is Control control
                ? VisualStateManager.GoToState(control, stateName, useTransitions)
                : VisualStateManager.GoToElementState(element, stateName, useTransitions);
        }
    }

    public static class ViewEx
    {
        /// <summary>True inside a designer.</summary>
        public static bool IsDesignTime(DependencyObject element)
        {
            return DesignerProperties.GetIsInDesignMode(element);
        }
    }

    public static class VisualTreeEx
    {
        /// <summary>
        /// Ancestors of the element, nearest first. A popup's content ends the walk, unless
        /// includePopup lets it go on through the popup to the element that owns it.
        /// </summary>
        public static IEnumerable<DependencyObject> GetParents(this DependencyObject element, bool includePopup = false)
        {
            for (var parent = GetParent(element, includePopup); parent != null; parent = GetParent(parent, includePopup))
            {
                yield return parent;
            }
        }

        /// <summary>Ancestors that lie beyond the popups holding the element.</summary>
        public static IEnumerable<DependencyObject> GetParentsPopup(this DependencyObject element)
        {
            return element.GetParents(true).SkipWhile(parent => !(parent is Popup)).Where(parent => !(parent is Popup));
        }

        private static DependencyObject GetParent(DependencyObject element, bool includePopup)
        {
            if (element is Popup popup)
            {
                return popup.Parent ?? VisualTreeHelper.GetParent(popup) ?? popup.PlacementTarget;
            }
            if (element is FrameworkElement fe && fe.Parent is Popup owner)
            {
                return includePopup ? owner : null;
            }
            if (element is Visual || element is System.Windows.Media.Media3D.Visual3D)
            {
                var visualParent = VisualTreeHelper.GetParent(element);
                if (visualParent != null)
                {
                    return visualParent;
                }
            }
            return LogicalTreeHelper.GetParent(element);
        }

        /// <summary>Transform from the element to another visual; identity when they are not connected.</summary>
        public static GeneralTransform C1TransformToVisual(this Visual element, Visual visual)
        {
            try
            {
                return element.TransformToVisual(visual);
            }
            catch (InvalidOperationException)
            {
                return Transform.Identity;
            }
        }
    }
}
