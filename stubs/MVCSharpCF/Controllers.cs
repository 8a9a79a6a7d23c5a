// Stand-in for MVCSharpCF's controllers (MVCSharpCF.Core): a controller holds its view; the typed
// base gives the view as the view interface the controller works with.
using MVCSharpCF.Core.Views;

namespace MVCSharpCF.Core
{
    public interface IController
    {
        IView View { get; set; }
    }

    public abstract class ControllerBase : IController
    {
        private IView _view;

        public virtual IView View
        {
            get { return _view; }
            set { _view = value; }
        }
    }

    public abstract class ControllerBase<T> : ControllerBase where T : class, IView
    {
        public new virtual T View
        {
            get { return base.View as T; }
            set { base.View = value; }
        }
    }
}
