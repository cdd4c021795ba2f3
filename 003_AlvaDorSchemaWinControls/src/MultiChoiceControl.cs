/*
 * Index field for columns that accept several choices. It shows a panel with one check box per
 * column choice and, when fill-ins are allowed, a check box and text box for a free value. Value
 * is a string with each entry wrapped in ";#" delimiters, e.g. ";#Red;#Blue;#"; setting it ticks
 * matching boxes and moves any leftover text into the fill-in. The fill-in controls come from
 * field initializers that run before the base constructor calls GenerateDataControl, while their
 * caption, width and CheckedChanged handler are set afterwards in this constructor.
 */
using System;
using System.Text;
using System.Windows.Forms;
using AlvaDor.Schema.Client;

namespace AlvaDor.Schema.WinControls
{
    public class MultiChoiceControl : IndexControlBase
    {
        private string VALUEDELIM = ";#";
        private TextBox _tboxFillin = new TextBox();
        private CheckBox _chkFillin = new CheckBox();

        public MultiChoiceControl(Site site, DocumentClassBase dc, ColumnBase col) : 
            base(site,dc,col) 
        {
            
            _tboxFillin.Enabled = false;
            _tboxFillin.Width = 150;

            _chkFillin.Checked = false;
            _chkFillin.Text = ResourceHelper.GetString("SpecifyValue");
            _chkFillin.Width = 500;
            _chkFillin.CheckedChanged +=new EventHandler(_chkFillin_CheckedChanged);
        }

        public override string Value
        {
            get
            {
                return GetMultiChoiceValue();
            }
            set
            {
                SetMultiChoiceValue(value);
            }
        }

        /// <summary>
        /// The value must not be null. Example with choices Red and Blue and the value
        /// "Red;#Other": the fill-in text starts as ";#Red;#Other;#", and the split yields Red and
        /// Other. The Red box is ticked and ";#Red;#" collapses to ";#", leaving ";#Other;#", which
        /// is trimmed to "Other" and switches the fill-in on.
        /// </summary>
        private void SetMultiChoiceValue(string value)
        {
            string[] delimiter = new string[]{VALUEDELIM};
            string[] multiChoices = new string[0];
            _chkFillin.Checked = false;
            _tboxFillin.Enabled = false;

            if (value.StartsWith(";#") == false)
                _tboxFillin.Text = ";#" + value;
            else
                _tboxFillin.Text = value;
            if (_tboxFillin.Text.EndsWith(";#") == false)
                _tboxFillin.Text += ";#";

            multiChoices = value.Split(delimiter, StringSplitOptions.RemoveEmptyEntries);
            
            //set multiselect checkboxes true if wasn"t fillin
            foreach (Control ctl in DataControl.Controls)
            {
                if (ctl is CheckBox)
                {
                    CheckBox chk = (CheckBox)ctl;

                    // The fill-in check box lives in the same panel, so it is skipped here to
                    // avoid clearing it or matching it against choices.
                    if (chk != _chkFillin )
                    {
                        chk.Checked = false;

                        //---check choices to set
                        for (int i = 0; i < multiChoices.Length; i++)
                            if (string.Compare(chk.Text, multiChoices[i]) == 0)
                            {
                                // Matching is case-sensitive, and each matched choice is removed
                                // from the fill-in text, so only unmatched entries remain there.
                                _tboxFillin.Text = _tboxFillin.Text.Replace(";#" + multiChoices[i] + ";#", ";#");
                                chk.Checked = true;
                                break;
                            }
                    }
                }
            }
            //set fillin controls
            try
            {
                if (_tboxFillin.Text.StartsWith(";#"))
                    _tboxFillin.Text = _tboxFillin.Text.Substring(2, _tboxFillin.Text.Length - 2);
                if (_tboxFillin.Text.EndsWith(";#"))
                    _tboxFillin.Text = _tboxFillin.Text.Substring(0, _tboxFillin.Text.Length - 2);
                _tboxFillin.Text = _tboxFillin.Text.Trim();
                if (_tboxFillin.Text != string.Empty)
                {
                    _chkFillin.Checked = true;
                    _tboxFillin.Enabled = true;
                }
            }
            catch { }
        }

        /// <summary>
        /// Unticks every box, empties and disables the fill-in, and then reapplies the column
        /// default through Value, which re-ticks matching boxes and may re-enable the fill-in text
        /// box.
        /// </summary>
        private void ClearValues()
        {
            Panel panel = (Panel)DataControl;
            if (panel == null || panel.Controls == null)
                return;

            //clear all the checkboxes
            foreach (Control ctl in panel.Controls)
                if (ctl is CheckBox)
                    ((CheckBox)ctl).Checked = false;

            _tboxFillin.Text = "";
            _tboxFillin.Enabled = false;
            _chkFillin.Enabled = false;
            
            //--set default value
            if(_col.DefaultValue != string.Empty && _col.DefaultValue != null)
            {
                this.Value = _col.DefaultValue;
            }
        }

        /// <summary>
        /// Ticked choice boxes come out in panel order after a leading ";#", each followed by ";#";
        /// e.g. Red and Blue give ";#Red;#Blue;#". Nothing ticked gives string.Empty, which
        /// ValidateRequirement treats as missing for a required column. The fill-in text is
        /// appended only when fill-ins are allowed, its box is ticked and it holds text.
        /// </summary>
        private string GetMultiChoiceValue()
        {
            string returnValue = string.Empty;
            if (DataControl.Controls.Count < 1)
                return string.Empty;
            
            //Get the multichoice
            foreach (Control ctl in DataControl.Controls)
            {
                if (ctl is CheckBox)
                    if (((CheckBox)ctl).Checked == true && ctl != _chkFillin)
                    {
                        if (returnValue == string.Empty)
                            returnValue = VALUEDELIM;   // seed it with a ";#"
                        returnValue += ctl.Text + VALUEDELIM;
                    }
            }

            //set fillin values
            if (_col.AllowFillIns == true)
                if (_chkFillin.Checked == true)
                {
                    if (!string.IsNullOrEmpty(_tboxFillin.Text))
                    {
                        if (returnValue == string.Empty)
                            returnValue = VALUEDELIM;
                        returnValue += _tboxFillin.Text + VALUEDELIM;

                    }
                }

            return returnValue;
        }

        public override bool ValidateControl()
        {
            return this.ValidateRequirement();
        }

        /// <summary>
        /// Stacks the controls top-down with 2-pixel gaps and grows the panel by the same amount,
        /// so with n choices each h pixels high the panel is n(h+2) tall before the fill-ins.
        /// </summary>
        protected override void GenerateDataControl(bool isImagingSite)
        {
            int top = 0;

            //add a panel to hold the corresponding options and the fill in
            System.Windows.Forms.Panel dataPanel = new Panel();

            dataPanel.Height = 0;
            foreach (string choice in _col.Choices)
            {
                CheckBox chk = new CheckBox();
                chk.Text = choice;
                chk.Left = 2;
                chk.Top = top;
                chk.Width = dataPanel.Width;
                chk.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
                top = top + chk.Height + 2;
                dataPanel.Controls.Add(chk);

                // The default is compared case-insensitively with one choice at a time, so only a
                // default that names a single choice ticks a box here.
                if (_col.DefaultValue != null && _col.DefaultValue.ToUpper() == choice.ToUpper())
                {
                    chk.Checked = true;
                }
                dataPanel.Height = dataPanel.Height + chk.Height + 2;
            }

            //---- FILL INS
            if (_col.AllowFillIns == true)
            {
                _chkFillin.Left = 2;
                
                _chkFillin.Top = top;
                top = top + _chkFillin.Height + 2;
                dataPanel.Controls.Add(_chkFillin);
                dataPanel.Height = dataPanel.Height + _chkFillin.Height + 2;

                // The text box is indented to 22, below its check box, which sits at 2.
                _tboxFillin.Left = 22;
                _tboxFillin.Top = top;
                top = top + _tboxFillin.Height + 2;
                dataPanel.Controls.Add(_tboxFillin);
                dataPanel.Height = dataPanel.Height + _tboxFillin.Height + 2;
            }


            this.DataControl = dataPanel;
        }

        private void _chkFillin_CheckedChanged(object sender, EventArgs e)
        {
            _tboxFillin.Enabled = _chkFillin.Checked;
        }

        /// <summary>
        /// The fill-in controls are disposed here because, when fill-ins are not allowed, they are
        /// never added to the panel, and the base class's disposal of panel children would not
        /// reach them.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && _tboxFillin != null && !_tboxFillin.IsDisposed)
                _tboxFillin.Dispose();
            if (disposing && _chkFillin != null && !_chkFillin.IsDisposed)
                _chkFillin.Dispose();

            base.Dispose(disposing);
        }
    }
}
