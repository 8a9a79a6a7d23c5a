using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace ESRI.ArcGIS.Mobile.Designer
{
    /// <summary>
    /// Carries one property edit started from a designer verb to the property's UI type editor: it
    /// is the editor's context (component, property, change notices) and the service that shows
    /// the editor's dialog through the host.
    /// </summary>
    class EditorServiceContext : IWindowsFormsEditorService, ITypeDescriptorContext
    {
        private readonly ComponentDesigner m_designer;
        private readonly PropertyDescriptor m_property;

        private EditorServiceContext(ComponentDesigner designer, PropertyDescriptor property)
        {
            m_designer = designer;
            m_property = property;
        }

        /// <summary>
        /// Opens the editor of the named property of objectToChange and stores the value it
        /// returns when that is another object; an editor that changes a collection in place
        /// returns the same one.
        /// </summary>
        public static object EditValue(ComponentDesigner designer, object objectToChange, string propName)
        {
            PropertyDescriptor property = TypeDescriptor.GetProperties(objectToChange)[propName];
            EditorServiceContext context = new EditorServiceContext(designer, property);
            UITypeEditor editor = (UITypeEditor)property.GetEditor(typeof(UITypeEditor));
            object value = property.GetValue(objectToChange);
            object newValue = editor.EditValue(context, context, value);
            if (newValue != value)
            {
                property.SetValue(objectToChange, newValue);
            }
            return newValue;
        }

        #region ITypeDescriptorContext

        public IContainer Container
        {
            get { return m_designer.Component.Site == null ? null : m_designer.Component.Site.Container; }
        }

        public object Instance
        {
            get { return m_designer.Component; }
        }

        public PropertyDescriptor PropertyDescriptor
        {
            get { return m_property; }
        }

        public bool OnComponentChanging()
        {
            IComponentChangeService changeService = (IComponentChangeService)GetService(typeof(IComponentChangeService));
            if (changeService != null)
            {
                try
                {
                    changeService.OnComponentChanging(m_designer.Component, m_property);
                }
                catch (CheckoutException e)
                {
                    if (e == CheckoutException.Canceled)
                    {
                        return false;
                    }
                    throw;
                }
            }
            return true;
        }

        public void OnComponentChanged()
        {
            IComponentChangeService changeService = (IComponentChangeService)GetService(typeof(IComponentChangeService));
            if (changeService != null)
            {
                changeService.OnComponentChanged(m_designer.Component, m_property, null, null);
            }
        }

        public object GetService(Type serviceType)
        {
            if (serviceType == typeof(IWindowsFormsEditorService) || serviceType == typeof(ITypeDescriptorContext))
            {
                return this;
            }
            ISite site = m_designer.Component.Site;
            return site == null ? null : site.GetService(serviceType);
        }

        #endregion

        #region IWindowsFormsEditorService

        /// <summary>
        /// The host's UI service shows the dialog when there is one, so it gets the host window as
        /// its owner.
        /// </summary>
        public DialogResult ShowDialog(Form dialog)
        {
            IUIService uiService = (IUIService)GetService(typeof(IUIService));
            if (uiService != null)
            {
                return uiService.ShowDialog(dialog);
            }
            return dialog.ShowDialog();
        }

        /// <summary>
        /// The designers' verbs open collection editors, which edit in a dialog; no drop-down
        /// editor is started from here.
        /// </summary>
        public void DropDownControl(Control control)
        {
            throw new NotSupportedException();
        }

        public void CloseDropDown()
        {
        }

        #endregion
    }
}
