<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class WndConfig
    Inherits CustomProWindow

    Friend WithEvents chkDefQuery As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkCustomTemp As Global.System.Windows.Controls.CheckBox

    Friend WithEvents btnSelectOutputPath As Global.System.Windows.Controls.Button

    Friend WithEvents txtCustomTemp As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtPortailVALVOBEXUsername As Global.System.Windows.Controls.TextBox

    Friend WithEvents pswPortailVALVOBEX As Global.System.Windows.Controls.PasswordBox

    Friend WithEvents chkPortailDev As Global.System.Windows.Controls.CheckBox

    Friend WithEvents txtAreaField As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtAreaLen As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtAreaPreci As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtPerimeter As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtPerimeterLen As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtPerimeterPreci As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtLength As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtLengthLen As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtLengthPreci As Global.System.Windows.Controls.TextBox

    Friend WithEvents BtnOK As Global.System.Windows.Controls.Button

    Friend WithEvents BtnCancel As Global.System.Windows.Controls.Button
End Class
