/*
 * Lets the user pick several lookup items by moving them between an available list and a selected
 * list. Call SetValue after construction to sort the choices into the two lists, show the dialog,
 * and after OK read GetValue for the result string. SetValue and GetValue work with ids joined by
 * ";#". Both list boxes hold the LookupItem objects themselves, and the buttons move those objects
 * from one list to the other.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using AlvaDor.Schema.Client;

namespace AlvaDor.Schema.WinControls
{
    public class frmMultiChoiceSelectorDialog : Form
    {
        List<AlvaDor.Schema.Client.LookupItem> _choices;

        private IContainer components;
        private ListBox liAvailable;
        private ListBox liSelected;
        private Label lblAvailable;
        private Label lblSelected;
        private Button btnCancel;
        private Button btnOK;
        private Button btnSelectSelected;
        private Button btnDeselectSelected;
        private Button btnDeselectAll;
        private Button btnSelectAll;

        public frmMultiChoiceSelectorDialog(List<AlvaDor.Schema.Client.LookupItem> Choices)
        {
            this.InitializeComponent();
            // This must run after InitializeComponent, because it writes to the labels and buttons
            // that method creates. It also replaces the designer's fixed text.
            this.ApplyResourceStrings();

            _choices = Choices;
            // Each list shows an item's Value, while GetValue reads the item's Id from the same
            // object.
            this.liAvailable.DisplayMember = "Value";
            this.liSelected.DisplayMember = "Value";
        }

        void ApplyResourceStrings()
        {
            this.lblAvailable.Text = ResourceHelper.GetString("Available");
            this.lblSelected.Text = ResourceHelper.GetString("Selected");
            this.btnCancel.Text = ResourceHelper.GetString("Cancel");
            this.btnOK.Text = ResourceHelper.GetString("OK");
            this.Text = ResourceHelper.GetString("SelectLookupItems");
        }

        public void SetValue(string Value)
        {
            this.liAvailable.Items.Clear();
            this.liSelected.Items.Clear();

            // Wrapping the value in delimiters lets every id be matched with ";#" on both sides.
            // For example "3;#Red;#5;#Blue" becomes ";#3;#Red;#5;#Blue;#", which contains ";#3;#"
            // but not ";#35;#". If _choices is null, both lists stay empty.
            Value = ";#" + Value + ";#";
            if (_choices != null)
            {
                foreach (AlvaDor.Schema.Client.LookupItem item in _choices)
                {
                    if (Value.Contains(string.Format(";#{0};#", item.Id.ToString())))
                        this.liSelected.Items.Add(item);
                    else
                        this.liAvailable.Items.Add(item);
                }
            }
        }

        public string GetValue()
        {
            // No selection gives an empty string, and a single selection gives just its id.
            if (this.liSelected.Items.Count == 0)
                return string.Empty;

            if (this.liSelected.Items.Count == 1)
                return ((LookupItem)this.liSelected.Items[0]).Id.ToString();

            // Two or more selections give id and text pairs, so ids 3 Red and 5 Blue give
            // "3;#Red;#5;#Blue;#", with a trailing delimiter.
            string value = "";
            foreach (LookupItem item in this.liSelected.Items)
                value += (item.Id.ToString() + ";#" + item.Value + ";#");
            return value;
        }

        private void btnSelectAll_Click(object sender, EventArgs e)
        {
            // The i++, i-- pair keeps i at 0, so each pass moves the first item until the list is
            // empty.
            for (int i = 0; i < liAvailable.Items.Count; i++, i--)
            {
                liSelected.Items.Add(liAvailable.Items[i]);
                liAvailable.Items.RemoveAt(i);
            }
        }

        private void btnSelectSelected_Click(object sender, EventArgs e)
        {
            // Loops over a copy of the selection, which a list box may change as items are removed.
            foreach (LookupItem item in new System.Collections.ArrayList(liAvailable.SelectedItems))
            {
                liSelected.Items.Add(item);
                liAvailable.Items.Remove(item);
            }
        }

        private void btnDeselectSelected_Click(object sender, EventArgs e)
        {
            // A copy of the selection, as for the select button.
            foreach (LookupItem item in new System.Collections.ArrayList(liSelected.SelectedItems))
            {
                liAvailable.Items.Add(item);
                liSelected.Items.Remove(item);
            }
        }

        private void btnDeselectAll_Click(object sender, EventArgs e)
        {
            // As in select all, i stays at 0 until the selected list is empty.
            for (int i = 0; i < liSelected.Items.Count; i++, i--)
            {
                liAvailable.Items.Add(liSelected.Items[i]);
                liSelected.Items.RemoveAt(i);
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Setting DialogResult makes ShowDialog return OK, which tells the caller to read
            // GetValue.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.liAvailable = new ListBox();
            this.liSelected = new ListBox();
            this.lblAvailable = new Label();
            this.lblSelected = new Label();
            this.btnCancel = new Button();
            this.btnOK = new Button();
            this.btnSelectSelected = new Button();
            this.btnDeselectSelected = new Button();
            this.btnDeselectAll = new Button();
            this.btnSelectAll = new Button();
            this.SuspendLayout();
            // 
            // liAvailable
            // 
            this.liAvailable.FormattingEnabled = true;
            this.liAvailable.Location = new System.Drawing.Point(12, 25);
            this.liAvailable.Name = "liAvailable";
            this.liAvailable.SelectionMode = SelectionMode.MultiExtended;
            this.liAvailable.Size = new System.Drawing.Size(221, 199);
            this.liAvailable.TabIndex = 0;
            // 
            // liSelected
            // 
            this.liSelected.FormattingEnabled = true;
            this.liSelected.Location = new System.Drawing.Point(276, 25);
            this.liSelected.Name = "liSelected";
            this.liSelected.SelectionMode = SelectionMode.MultiExtended;
            this.liSelected.Size = new System.Drawing.Size(221, 199);
            this.liSelected.TabIndex = 1;
            // 
            // lblAvailable
            // 
            this.lblAvailable.AutoSize = true;
            this.lblAvailable.Location = new System.Drawing.Point(12, 9);
            this.lblAvailable.Name = "lblAvailable";
            this.lblAvailable.Size = new System.Drawing.Size(50, 13);
            this.lblAvailable.TabIndex = 2;
            this.lblAvailable.Text = "Available";
            // 
            // lblSelected
            // 
            this.lblSelected.AutoSize = true;
            this.lblSelected.Location = new System.Drawing.Point(273, 9);
            this.lblSelected.Name = "lblSelected";
            this.lblSelected.Size = new System.Drawing.Size(49, 13);
            this.lblSelected.TabIndex = 3;
            this.lblSelected.Text = "Selected";
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(422, 232);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(341, 232);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 5;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            // 
            // btnSelectSelected
            // 
            this.btnSelectSelected.Location = new System.Drawing.Point(237, 95);
            this.btnSelectSelected.Name = "btnSelectSelected";
            this.btnSelectSelected.Size = new System.Drawing.Size(35, 23);
            this.btnSelectSelected.TabIndex = 6;
            this.btnSelectSelected.Text = ">";
            this.btnSelectSelected.UseVisualStyleBackColor = true;
            this.btnSelectSelected.Click += new EventHandler(this.btnSelectSelected_Click);
            // 
            // btnDeselectSelected
            // 
            this.btnDeselectSelected.Location = new System.Drawing.Point(237, 122);
            this.btnDeselectSelected.Name = "btnDeselectSelected";
            this.btnDeselectSelected.Size = new System.Drawing.Size(35, 23);
            this.btnDeselectSelected.TabIndex = 7;
            this.btnDeselectSelected.Text = "<";
            this.btnDeselectSelected.UseVisualStyleBackColor = true;
            this.btnDeselectSelected.Click += new EventHandler(this.btnDeselectSelected_Click);
            // 
            // btnDeselectAll
            // 
            this.btnDeselectAll.Location = new System.Drawing.Point(237, 151);
            this.btnDeselectAll.Name = "btnDeselectAll";
            this.btnDeselectAll.Size = new System.Drawing.Size(35, 23);
            this.btnDeselectAll.TabIndex = 8;
            this.btnDeselectAll.Text = "<<";
            this.btnDeselectAll.UseVisualStyleBackColor = true;
            this.btnDeselectAll.Click += new EventHandler(this.btnDeselectAll_Click);
            // 
            // btnSelectAll
            // 
            this.btnSelectAll.Location = new System.Drawing.Point(237, 66);
            this.btnSelectAll.Name = "btnSelectAll";
            this.btnSelectAll.Size = new System.Drawing.Size(35, 23);
            this.btnSelectAll.TabIndex = 9;
            this.btnSelectAll.Text = ">>";
            this.btnSelectAll.UseVisualStyleBackColor = true;
            this.btnSelectAll.Click += new EventHandler(this.btnSelectAll_Click);
            // 
            // frmMultiChoiceSelectorDialog
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(508, 267);
            this.Controls.Add(this.btnSelectAll);
            this.Controls.Add(this.btnDeselectAll);
            this.Controls.Add(this.btnDeselectSelected);
            this.Controls.Add(this.btnSelectSelected);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.lblSelected);
            this.Controls.Add(this.lblAvailable);
            this.Controls.Add(this.liSelected);
            this.Controls.Add(this.liAvailable);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmMultiChoiceSelectorDialog";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Select Lookup Items";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
