using System.ComponentModel;

namespace SELVEREN.Aspect.Installer.Helper {
    public partial class AspectInstaller {
        private IContainer components;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
        }
    }
}
