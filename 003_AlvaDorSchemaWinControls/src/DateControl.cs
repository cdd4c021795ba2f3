using System;
using System.ComponentModel;
using System.Windows.Forms;
using AlvaDor.Schema.Client;

namespace AlvaDor.Schema.WinControls
{
    /// <summary>
    /// Index Tool's date control, which view the date in string.
    /// </summary>
    public class DateControl : IndexControlBase
    {
        #region Fields

        private DateTimePicker _dtp = new DateTimePicker();
        private CheckBox _chkboxNull = new CheckBox();

        #endregion

        #region Initialize

        /// <summary>
        /// Initialize a new instance of <see cref="DateControl"/> class.
        /// </summary>
        /// <param name="site">
        /// A <see cref="Site"/> object that represents Perceptive Document 
        /// Imaging Server in a system.
        /// </param>
        /// <param name="dc">
        /// A <see cref="DocumentClassBase"/> object that presents the schema in 
        /// Perceptive Document Imaging Server.
        /// </param>
        /// <param name="col">
        /// A <see cref="ColumnBase"/> object that represents the metadata in schema.
        /// </param>
        public DateControl(Site site, DocumentClassBase dc, ColumnBase col)
            : base(site, dc, col)
        {
        }

        #endregion

        #region Methods/Properties/...

        #region Public

        /// <summary>
        /// Gets or sets the value that the DateTimePicker object bonds to.
        /// </summary>
        public override string Value
        {
            // An empty string stands for "no date" and is returned only while the empty checkbox
            // is checked.
            get
            {
                if (_chkboxNull.Checked)
                {
                    return string.Empty;
                }

                // remove the time
                return _dtp.Value.Subtract(_dtp.Value.TimeOfDay).ToString("s");
            }
            set
            {
                DateTime refdate;

                // Text that does not parse, including the empty string the getter returns, marks
                // the field empty only on an optional column. A required column keeps its previous
                // date.
                if (DateTime.TryParse(value, out refdate))
                {
                    _dtp.Value = refdate;

                    // A parsed date clears the empty state, so the getter returns that date again.
                    this._chkboxNull.Checked = false;
                    this._dtp.Enabled = true;
                }
                else
                {
                    if (!_col.IsRequired)
                    {
                        this._chkboxNull.Checked = true;
                        this._dtp.Enabled = false;
                    }
                }
            }
        }

        public override bool ValidateControl()
        {
            bool isValid = ValidateRequirement();
            // The error is cleared only when the check passes. A failing check leaves the error
            // provider as it is here.
            if (isValid) errProvider.SetError(DataControl, string.Empty);
            return isValid;
        }
        #endregion

        #region Protected

        protected override void GenerateDataControl(bool isImagingSite)
        {
            Panel panel = new Panel();
            bool defaultValidFlag = true;

            _dtp.Anchor = AnchorStyles.Top | AnchorStyles.Left |
                AnchorStyles.Right;
            _dtp.Format = DateTimePickerFormat.Short;
            // The marker matches in any letter case. A null DefaultValue counts as no default.
            if (_col.DefaultValue != null && _col.DefaultValue.ToUpper() == "[TODAY]")
            {
                _dtp.Value = DateTime.Now;
            }
            else if (Microsoft.VisualBasic.Information.IsDate(_col.DefaultValue))
            {
                _dtp.Value = DateTime.Parse(_col.DefaultValue);
            }
            else
            {
                // Any other default leaves the picker's own value and starts an optional field as
                // empty.
                defaultValidFlag = false;
            }

            panel.Controls.Add(_dtp);

            // The picker sits 5 pixels from the top, and the panel leaves 5 pixels below its last
            // control.
            _dtp.Top = 5;
            panel.Height = _dtp.Bottom + 5;

            if (!Column.IsRequired)
            {
                _chkboxNull.Text = ResourceHelper.GetString("EmptyDate");
                // The handler is attached before Checked is set, so an invalid default also runs
                // it.
                _chkboxNull.CheckedChanged += new EventHandler(this.chkboxNull_CheckedChanged);

                if (!defaultValidFlag)
                {
                    _chkboxNull.Checked = true;
                }

                panel.Controls.Add(_chkboxNull);

                _chkboxNull.Top = _dtp.Bottom + 5;
                panel.Height = _chkboxNull.Bottom + 5;

                _dtp.Enabled = !_chkboxNull.Checked;
            }

            DataControl = panel;
        }

        private void chkboxNull_CheckedChanged(object sender, EventArgs e)
        {
            if (!_col.IsRequired)
            {
                _dtp.Enabled = !_chkboxNull.Checked;
            }

            if (_dtp.Enabled)
            {
                _dtp.Focus();
            }
        }
        #endregion

        /// <summary>
        /// Clear up all controls in Date control.
        /// </summary>
        /// <param name="disposing">
        /// A <see cref="Boolean"/> value If is true, the object has been disposed.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            // The IsDisposed checks let Dispose run more than once without disposing the child
            // controls again. The finalizer leaves them alone.
            if (disposing && _dtp != null && !_dtp.IsDisposed) _dtp.Dispose();
            if (disposing && _chkboxNull != null && !_chkboxNull.IsDisposed) _chkboxNull.Dispose();
            base.Dispose(disposing);
        }

        #endregion
    }
}
