// Stand-in for MVCSharpCF's views (MVCSharpCF.Core.Views, MVCSharpCF.Core.Attributes,
// MVCSharpCF.Mobile): a view knows its controller; a form view whose class names a controller
// with [Controller] gets one made for it when it loads without one.
using System;
using System.Windows.Forms;
using MVCSharpCF.Core;
using MVCSharpCF.Core.Attributes;
using MVCSharpCF.Core.Views;

namespace MVCSharpCF.Core.Views
{
    public interface IView
    {
        IController Controller { get; set; }
    }
}

namespace MVCSharpCF.Core.Attributes
{
    [AttributeUsage(AttributeTargets.Class, Inherited = true)]
    public sealed class ControllerAttribute : Attribute
    {
        public ControllerAttribute(Type controllerType)
        {
            ControllerType = controllerType;
        }

        public Type ControllerType { get; private set; }
    }
}

namespace MVCSharpCF.Mobile
{
    public class MobileFormView : Form, IView
    {
        public MobileFormView()
        {
            // As on the handheld, the view's window exists from construction, so controllers may
            // invoke on it before it is shown.
            CreateHandle();
        }

        public IController Controller { get; set; }

        protected override void OnLoad(EventArgs e)
        {
            if (Controller == null)
            {
                var attributes = GetType().GetCustomAttributes(typeof(ControllerAttribute), true);
                if (attributes.Length > 0)
                {
                    var controller = (IController)Activator.CreateInstance(((ControllerAttribute)attributes[0]).ControllerType);
                    controller.View = this;
                    Controller = controller;
                }
            }
            base.OnLoad(e);
        }
    }
}
