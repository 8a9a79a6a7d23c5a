using System.Windows.Forms;

namespace SELVEREN.Aspect.CAD
{
    /// <summary>
    /// Asks for the password of a protected drawing: shows the drawing's path and takes the password typed.
    /// </summary>
    internal class PasswordForm : Form
    {
        internal readonly Label drawingPath = new Label { Dock = DockStyle.Top, AutoEllipsis = true };
        internal readonly TextBox textBox1 = new TextBox { Dock = DockStyle.Top, UseSystemPasswordChar = true };

        public PasswordForm()
        {
            Text = "Drawing password";
            var okButton = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            Controls.Add(okButton);
            Controls.Add(textBox1);
            Controls.Add(drawingPath);
            AcceptButton = okButton;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ClientSize = new System.Drawing.Size(320, 80);
        }
    }
}
