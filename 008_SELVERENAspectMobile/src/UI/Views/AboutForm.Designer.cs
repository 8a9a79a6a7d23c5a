namespace SELVEREN.Aspect.Mobile.UI.Views
{
    partial class AboutForm
    {
        private System.ComponentModel.IContainer components;

        private System.Windows.Forms.MainMenu mainMenu1;
        private System.Windows.Forms.MenuItem menuItemOk;
        private System.Windows.Forms.MenuItem menuItem1;
        private Resco.Controls.DetailView.DetailView detailView_NewProjectDetail;
        private Resco.Controls.DetailView.ItemTextBox textBoxVersion;
        private Resco.Controls.DetailView.Item item1;
        private Resco.Controls.DetailView.ItemTextBox textBoxSerialNumber;
        private Resco.Controls.DetailView.Item item2;
        private Resco.Controls.DetailView.ItemTextBox itemTextBoxExpirationDate;
        private Resco.Controls.DetailView.Item item3;
        private Resco.Controls.DetailView.ItemTextBox textBoxWebsite;
        private Resco.Controls.DetailView.Item item4;
        private Resco.Controls.DetailView.ItemTextBox textBoxContactInformation;
        private Resco.Controls.DetailView.Item item5;
        private Resco.Controls.DetailView.ItemTextBox textBoxEmail;
        private Resco.Controls.DetailView.Item item6;
        private Resco.Controls.DetailView.ItemTextBox textBoxCopyright;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void Componentize()
        {
            this.components = new System.ComponentModel.Container();
            this.components.Add(this.mainMenu1);
            this.components.Add(this.menuItemOk);
            this.components.Add(this.menuItem1);
            this.components.Add(this.detailView_NewProjectDetail);
            this.components.Add(this.textBoxVersion);
            this.components.Add(this.item1);
            this.components.Add(this.textBoxSerialNumber);
            this.components.Add(this.item2);
            this.components.Add(this.itemTextBoxExpirationDate);
            this.components.Add(this.item3);
            this.components.Add(this.textBoxWebsite);
            this.components.Add(this.item4);
            this.components.Add(this.textBoxContactInformation);
            this.components.Add(this.item5);
            this.components.Add(this.textBoxEmail);
            this.components.Add(this.item6);
            this.components.Add(this.textBoxCopyright);
        }

        private void InitializeComponent()
        {
            this.mainMenu1 = new System.Windows.Forms.MainMenu();
            this.menuItemOk = new System.Windows.Forms.MenuItem();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.detailView_NewProjectDetail = new Resco.Controls.DetailView.DetailView();
            this.textBoxVersion = new Resco.Controls.DetailView.ItemTextBox();
            this.item1 = new Resco.Controls.DetailView.Item();
            this.textBoxSerialNumber = new Resco.Controls.DetailView.ItemTextBox();
            this.item2 = new Resco.Controls.DetailView.Item();
            this.itemTextBoxExpirationDate = new Resco.Controls.DetailView.ItemTextBox();
            this.item3 = new Resco.Controls.DetailView.Item();
            this.textBoxWebsite = new Resco.Controls.DetailView.ItemTextBox();
            this.item4 = new Resco.Controls.DetailView.Item();
            this.textBoxContactInformation = new Resco.Controls.DetailView.ItemTextBox();
            this.item5 = new Resco.Controls.DetailView.Item();
            this.textBoxEmail = new Resco.Controls.DetailView.ItemTextBox();
            this.item6 = new Resco.Controls.DetailView.Item();
            this.textBoxCopyright = new Resco.Controls.DetailView.ItemTextBox();
            this.SuspendLayout();
            // 
            // mainMenu1
            // 
            this.mainMenu1.MenuItems.Add(this.menuItemOk);
            this.mainMenu1.MenuItems.Add(this.menuItem1);
            // 
            // menuItemOk
            // 
            this.menuItemOk.Text = "OK";
            this.menuItemOk.Click += new System.EventHandler(this.OkClick);
            // 
            // menuItem1
            // 
            this.menuItem1.Text = "Field Guide";
            this.menuItem1.Click += new System.EventHandler(this.OnFieldGuideClick);
            // 
            // detailView_NewProjectDetail
            // 
            this.detailView_NewProjectDetail.BackColor = System.Drawing.SystemColors.Window;
            this.detailView_NewProjectDetail.Dock = System.Windows.Forms.DockStyle.Fill;
            this.detailView_NewProjectDetail.Items.Add(this.textBoxVersion);
            this.detailView_NewProjectDetail.Items.Add(this.item1);
            this.detailView_NewProjectDetail.Items.Add(this.textBoxSerialNumber);
            this.detailView_NewProjectDetail.Items.Add(this.item2);
            this.detailView_NewProjectDetail.Items.Add(this.itemTextBoxExpirationDate);
            this.detailView_NewProjectDetail.Items.Add(this.item3);
            this.detailView_NewProjectDetail.Items.Add(this.textBoxWebsite);
            this.detailView_NewProjectDetail.Items.Add(this.item4);
            this.detailView_NewProjectDetail.Items.Add(this.textBoxContactInformation);
            this.detailView_NewProjectDetail.Items.Add(this.item5);
            this.detailView_NewProjectDetail.Items.Add(this.textBoxEmail);
            this.detailView_NewProjectDetail.Items.Add(this.item6);
            this.detailView_NewProjectDetail.Items.Add(this.textBoxCopyright);
            this.detailView_NewProjectDetail.KeyNavigation = true;
            this.detailView_NewProjectDetail.KeyTabNavigation = true;
            this.detailView_NewProjectDetail.Location = new System.Drawing.Point(0, 0);
            this.detailView_NewProjectDetail.Name = "detailView_NewProjectDetail";
            this.detailView_NewProjectDetail.SeparatorWidth = 15;
            this.detailView_NewProjectDetail.Size = new System.Drawing.Size(240, 268);
            this.detailView_NewProjectDetail.TabIndex = 2;
            this.detailView_NewProjectDetail.TabStop = false;
            // 
            // textBoxVersion
            // 
            this.textBoxVersion.Height = 20;
            this.textBoxVersion.Label = "Northwind Aspect Version:";
            this.textBoxVersion.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.textBoxVersion.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.textBoxVersion.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Top;
            this.textBoxVersion.Name = "textBoxVersion";
            this.textBoxVersion.NewLine = false;
            this.textBoxVersion.ReadOnly = true;
            this.textBoxVersion.Style = Resco.Controls.DetailView.RescoItemStyle.Outlook;
            this.textBoxVersion.Text = "1.0";
            this.textBoxVersion.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item1
            // 
            this.item1.Height = 3;
            this.item1.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item1.Name = "item1";
            // 
            // textBoxSerialNumber
            // 
            this.textBoxSerialNumber.Height = 20;
            this.textBoxSerialNumber.Label = "Serial Number:";
            this.textBoxSerialNumber.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.textBoxSerialNumber.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.textBoxSerialNumber.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Top;
            this.textBoxSerialNumber.MaxLength = -1;
            this.textBoxSerialNumber.Name = "textBoxSerialNumber";
            this.textBoxSerialNumber.ReadOnly = true;
            this.textBoxSerialNumber.Style = Resco.Controls.DetailView.RescoItemStyle.Outlook;
            this.textBoxSerialNumber.Text = "105113";
            this.textBoxSerialNumber.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item2
            // 
            this.item2.Height = 3;
            this.item2.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item2.Name = "item2";
            // 
            // itemTextBoxExpirationDate
            // 
            this.itemTextBoxExpirationDate.Height = 20;
            this.itemTextBoxExpirationDate.Label = "Expiration Date:";
            this.itemTextBoxExpirationDate.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.itemTextBoxExpirationDate.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.itemTextBoxExpirationDate.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Top;
            this.itemTextBoxExpirationDate.MaxLength = -1;
            this.itemTextBoxExpirationDate.Name = "itemTextBoxExpirationDate";
            this.itemTextBoxExpirationDate.ReadOnly = true;
            this.itemTextBoxExpirationDate.Style = Resco.Controls.DetailView.RescoItemStyle.Outlook;
            this.itemTextBoxExpirationDate.Text = "2012-06-23";
            this.itemTextBoxExpirationDate.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item3
            // 
            this.item3.Height = 3;
            this.item3.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item3.Name = "item3";
            // 
            // textBoxWebsite
            // 
            this.textBoxWebsite.Height = 20;
            this.textBoxWebsite.Label = "Website:";
            this.textBoxWebsite.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.textBoxWebsite.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.textBoxWebsite.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Top;
            this.textBoxWebsite.MaxLength = -1;
            this.textBoxWebsite.Name = "textBoxWebsite";
            this.textBoxWebsite.ReadOnly = true;
            this.textBoxWebsite.Style = Resco.Controls.DetailView.RescoItemStyle.Outlook;
            this.textBoxWebsite.Text = "http://www.northwind.example";
            this.textBoxWebsite.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.textBoxWebsite.WordWrap = true;
            // 
            // item4
            // 
            this.item4.Height = 3;
            this.item4.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item4.Name = "item4";
            // 
            // textBoxContactInformation
            // 
            this.textBoxContactInformation.Height = 20;
            this.textBoxContactInformation.Label = "Contact Info:";
            this.textBoxContactInformation.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.textBoxContactInformation.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.textBoxContactInformation.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Top;
            this.textBoxContactInformation.MaxLength = 10;
            this.textBoxContactInformation.Name = "textBoxContactInformation";
            this.textBoxContactInformation.ReadOnly = true;
            this.textBoxContactInformation.Style = Resco.Controls.DetailView.RescoItemStyle.Outlook;
            this.textBoxContactInformation.Text = "555-010-0100";
            this.textBoxContactInformation.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item5
            // 
            this.item5.Height = 3;
            this.item5.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item5.Name = "item5";
            // 
            // textBoxEmail
            // 
            this.textBoxEmail.Height = 20;
            this.textBoxEmail.Label = "Email:";
            this.textBoxEmail.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.textBoxEmail.LabelFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            this.textBoxEmail.LineAlign = Resco.Controls.DetailView.VerticalAlignment.Top;
            this.textBoxEmail.MaxLength = -1;
            this.textBoxEmail.Name = "textBoxEmail";
            this.textBoxEmail.ReadOnly = true;
            this.textBoxEmail.Style = Resco.Controls.DetailView.RescoItemStyle.Outlook;
            this.textBoxEmail.Text = "techsupport@northwind.example";
            this.textBoxEmail.TextFont = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular);
            // 
            // item6
            // 
            this.item6.Height = 4;
            this.item6.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.item6.Name = "item6";
            // 
            // textBoxCopyright
            // 
            this.textBoxCopyright.ItemBorder = Resco.Controls.DetailView.ItemBorder.None;
            this.textBoxCopyright.Label = "© 2011-2013 Northwind Instruments";
            this.textBoxCopyright.LabelAlignment = System.Windows.Forms.HorizontalAlignment.Left;
            this.textBoxCopyright.LabelWidth = 200;
            this.textBoxCopyright.Name = "textBoxCopyright";
            // 
            // AboutForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.ControlBox = false;
            this.Controls.Add(this.detailView_NewProjectDetail);
            this.Menu = this.mainMenu1;
            this.Name = "AboutForm";
            this.Text = "Northwind Aspect";
            this.ResumeLayout(false);
        }
    }
}
