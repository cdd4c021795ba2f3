/*
 * Edits one NetworkCredential: setting Credentials fills the three text boxes, or empties them on
 * null. OK builds a new credential from the boxes, and Cancel drops it. The label, button and
 * title texts set by InitializeComponent are defaults that ApplyResourceStrings then replaces with
 * texts from the resources.
 */
using System;
using System.Net;
using System.Windows.Forms;

namespace AlvaDor.Schema.WinControls
{
    /// <summary>
    /// Edits a user name, password and domain. Credentials holds what was entered after OK, and
    /// null after Cancel.
    /// </summary>
    public class CredentialEditorDialog : Form
    {
        private NetworkCredential _credentials;

        private Label lblUserName;
        private Label lblPassword;
        private Label label3;
        private TextBox txtUserName;
        private TextBox txtPassword;
        private TextBox txtDomain;
        private Button btnOK;
        private Button btnCancel;

        public CredentialEditorDialog()
        {
            // ApplyResourceStrings has to run after InitializeComponent, since the labels and
            // buttons it sets are created there.
            this.InitializeComponent();
            this.ApplyResourceStrings();
        }

        void ApplyResourceStrings()
        {
            this.lblUserName.Text = ResourceHelper.GetString("UserName");
            this.lblPassword.Text = ResourceHelper.GetString("Password");
            this.label3.Text = ResourceHelper.GetString("Domain");
            this.btnCancel.Text = ResourceHelper.GetString("Cancel");
            this.btnOK.Text = ResourceHelper.GetString("OK");
            this.Text = ResourceHelper.GetString("EditCredentials");
        }

        public NetworkCredential Credentials
        {
            get { return _credentials; }
            set
            {
                _credentials = value;
                this.txtUserName.Text = value == null ? string.Empty : value.UserName;
                this.txtPassword.Text = value == null ? string.Empty : value.Password;
                this.txtDomain.Text = value == null ? string.Empty : value.Domain;
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // OK always makes a new object from the boxes, even when nothing was changed, so the
            // caller never gets back the instance it set.
            _credentials = new NetworkCredential(this.txtUserName.Text, this.txtPassword.Text, this.txtDomain.Text);
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Cancel is also the form's CancelButton, so Escape runs this same path.
            _credentials = null;
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void InitializeComponent()
        {
            this.lblUserName = new Label();
            this.lblPassword = new Label();
            this.label3 = new Label();
            this.txtUserName = new TextBox();
            this.txtPassword = new TextBox();
            this.txtDomain = new TextBox();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // lblUserName
            // 
            this.lblUserName.Location = new System.Drawing.Point(12, 15);
            this.lblUserName.Name = "lblUserName";
            this.lblUserName.Size = new System.Drawing.Size(80, 13);
            this.lblUserName.Text = "User name";
            // 
            // lblPassword
            // 
            this.lblPassword.Location = new System.Drawing.Point(12, 41);
            this.lblPassword.Name = "lblPassword";
            this.lblPassword.Size = new System.Drawing.Size(80, 13);
            this.lblPassword.Text = "Password";
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(12, 67);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(80, 13);
            this.label3.Text = "Domain";
            // 
            // txtUserName
            // 
            this.txtUserName.Location = new System.Drawing.Point(98, 12);
            this.txtUserName.Name = "txtUserName";
            this.txtUserName.Size = new System.Drawing.Size(180, 20);
            this.txtUserName.TabIndex = 0;
            // 
            // txtPassword
            // 
            this.txtPassword.Location = new System.Drawing.Point(98, 38);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(180, 20);
            this.txtPassword.TabIndex = 1;
            this.txtPassword.UseSystemPasswordChar = true;
            // 
            // txtDomain
            // 
            this.txtDomain.Location = new System.Drawing.Point(98, 64);
            this.txtDomain.Name = "txtDomain";
            this.txtDomain.Size = new System.Drawing.Size(180, 20);
            this.txtDomain.TabIndex = 2;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(122, 98);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 3;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(203, 98);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            // 
            // CredentialEditorDialog
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(290, 133);
            this.Controls.Add(this.lblUserName);
            this.Controls.Add(this.lblPassword);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.txtUserName);
            this.Controls.Add(this.txtPassword);
            this.Controls.Add(this.txtDomain);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CredentialEditorDialog";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Credentials";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
