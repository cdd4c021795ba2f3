/*
 * Base user control for one index field of a document class. It holds a label, a data control that
 * each subclass builds, an optional image snippet between them, and an ErrorProvider for
 * validation messages. The constructor stores the site, document class and column, builds the
 * designer children, and then calls the abstract GenerateDataControl before adding, laying out and
 * wiring the data control. That call happens inside the base constructor, so a subclass's field
 * initializers have run by then but its constructor body has not.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using AlvaDor.Schema.Client;
using System.Drawing;

namespace AlvaDor.Schema.WinControls
{
    public abstract class IndexControlBase : UserControl
    {
        private Label _idxLabel;
        private Control _dataControl;
        protected Site _site;
        protected DocumentClassBase _docClass;
        protected ColumnBase _col;
        private System.ComponentModel.IContainer components;
        private PictureBox _pboxSnippet;
        protected ErrorProvider errProvider;


        /// <summary>
        /// String form of the field, as read from and written to the data control;
        /// ValidateRequirement treats string.Empty as no value entered.
        /// </summary>
        public abstract string Value { get; set; }
        public abstract bool ValidateControl();
        /// <summary>
        /// Runs from the base constructor with isImagingSite taken from the site's schema type; it
        /// must assign DataControl, because the constructor then adds, positions and walks it for
        /// focus handlers.
        /// </summary>
        protected abstract void GenerateDataControl(bool isImagingSite);

        public event EventHandler AutoIndexValueChanged;
        
        public virtual System.Windows.Forms.Control DataControl
        {
            get { return _dataControl; }
            set { _dataControl = value; }
        }
        public System.Windows.Forms.Label IndexLabel
        {
            get { return _idxLabel; }
            set { _idxLabel = value; }
        }
        public Site SchemaSite
        {
            get { return _site; }
            set { _site = value; }
        }
        public DocumentClassBase DocumentClass
        {
            get { return _docClass; }
            set { _docClass = value; }
        }
        public ColumnBase Column
        {
            get { return _col; }
            set { _col = value; }
        }

        /// <summary>
        /// Edit tracking exists only for TextBoxBase and MaskedTextBox data controls; for any other
        /// kind, such as a combo box or panel, the getter reports false and the setter does
        /// nothing.
        /// </summary>
        public bool Modified
        {
            get
            {
                if (DataControl == null)
                    return false;
                if (DataControl is TextBoxBase)
                    return ((TextBoxBase)DataControl).Modified;

                if (DataControl is MaskedTextBox)
                    return ((MaskedTextBox)DataControl).Modified;

                return false;
            }
            set
            {
                if (DataControl == null)
                    return;
                if (DataControl is TextBoxBase)
                {
                    ((TextBoxBase)DataControl).Modified = value;
                    return;
                }
                if (DataControl is MaskedTextBox)
                {
                    ((MaskedTextBox)DataControl).Modified = value;
                    return;
                }

            }
        }

        protected void OnAutoIndexValueChanged()
        {
            if (AutoIndexValueChanged != null)
                AutoIndexValueChanged(this, new EventArgs());
        }

        /// <summary>
        /// The comparison goes through the subclass's Value getter, so it uses that string form,
        /// such as an item id for a lookup. The event is skipped when nothing changes or when the
        /// new value is null or empty, so clearing a field raises nothing.
        /// </summary>
        public void SetValueWithAutoIndexEvents(string Value)
        {
            if (this.Value != Value)
            {
                this.Value = Value;
                if (!string.IsNullOrEmpty(Value))
                    OnAutoIndexValueChanged();
            }
        }

        public override string Text
        {
            get
            {
                return _idxLabel.Text;
            }
            set
            {
                _idxLabel.Text = value;
            }
        }

        public void SetError(string message)
        {
            if (DataControl == null) return;
            errProvider.SetError(DataControl, message);
        }


        public void ClearError()
        {
            if (DataControl == null) return;
            errProvider.SetError(DataControl, string.Empty);
        }

        /// <summary>
        /// The control takes ownership of the image: the previous one is disposed unless it is the
        /// same object, and the new one is later disposed by ClearSnippet or Dispose. A null image,
        /// or a row too narrow for a snippet (e.g. 160 wide with a 150 label gives 160 - 150 - 20 =
        /// -10), leaves the current snippet in place.
        /// </summary>
        public void SetSnippet(Image Snippet)
        {
            if (Snippet != null)
            {
                double Margin = (this.Width - _idxLabel.Width - 20);
                if (Margin < 1)
                    return;

                //reset the snippet just in case its the same image
                _pboxSnippet.Visible = false;
                if (_pboxSnippet.Image != null && _pboxSnippet.Image != Snippet)
                    _pboxSnippet.Image.Dispose();
                _pboxSnippet.Image = null;
                _pboxSnippet.Visible = true;
                _pboxSnippet.Image = Snippet;


                CenterDataControl();
            }
        }
      
        /// <summary>
        /// Layout is recomputed even when there was no snippet; the 10-pixel height restores the
        /// picture box's designer size.
        /// </summary>
        public void ClearSnippet()
        {
            if(_pboxSnippet != null && _pboxSnippet.Image != null )
            {
                _pboxSnippet.Visible = false;
                if (_pboxSnippet.Image != null)
                    _pboxSnippet.Image.Dispose();
                _pboxSnippet.Image = null;
                _pboxSnippet.Height = 10;
            }
                
            CenterDataControl();
        }
        
        public IndexControlBase(Site site, DocumentClassBase dc, ColumnBase col)
        {
            _site = site;
            _docClass = dc;
            _col = col;
            bool isImagingSite = site.SiteSchemaType == SiteType.ImagingSite;

            InitializeComponent();

            GenerateDataControl(isImagingSite);

            _idxLabel.Text = col.IndexLabel;

            this.Controls.Add(DataControl);
            CenterDataControl();
            SetGotFocusEvents(DataControl);

            // The asterisk is prepended after the caption is set, so Text reads back "*Amount" for
            // a required column labelled Amount.
            if (col.IsRequired == true)
                _idxLabel.Text = "*" + _idxLabel.Text;

            this.AccessibleName = col.Name;
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this._idxLabel = new System.Windows.Forms.Label();
            this.errProvider = new System.Windows.Forms.ErrorProvider(this.components);
            this._pboxSnippet = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.errProvider)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this._pboxSnippet)).BeginInit();
            this.SuspendLayout();
            // 
            // _idxLabel
            // 
            this._idxLabel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this._idxLabel.Location = new System.Drawing.Point(3, 0);
            this._idxLabel.Name = "_idxLabel";
            this._idxLabel.Size = new System.Drawing.Size(150, 28);
            this._idxLabel.TabIndex = 0;
            this._idxLabel.Text = "label1";
            this._idxLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // errProvider
            // 
            this.errProvider.ContainerControl = this;
            // 
            // _pboxSnippet
            // 
            this._pboxSnippet.Location = new System.Drawing.Point(172, 4);
            this._pboxSnippet.Name = "_pboxSnippet";
            this._pboxSnippet.Size = new System.Drawing.Size(223, 10);
            this._pboxSnippet.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this._pboxSnippet.TabIndex = 1;
            this._pboxSnippet.TabStop = false;
            this._pboxSnippet.Visible = false;
            // 
            // IndexControlBase
            // 
            this.Controls.Add(this._pboxSnippet);
            this.Controls.Add(this._idxLabel);
            this.Name = "IndexControlBase";
            this.Size = new System.Drawing.Size(415, 28);
            ((System.ComponentModel.ISupportInitialize)(this.errProvider)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this._pboxSnippet)).EndInit();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Throws when no data control or column is set. A required column with an empty value
        /// fails with ValueIsRequired. NUMBER and CURRENCY columns, matched case-insensitively, are
        /// then parsed and range-checked, and a passing number is written back in fixed-point form.
        /// </summary>
        protected bool ValidateRequirement()
        {
            if (DataControl == null)
                throw new Exception(ResourceHelper.GetString("CannotValidateNullControl"));
            if (Column == null)
                throw new Exception(ResourceHelper.GetString("NoColumnFoundInControl"));

            if (Column.IsRequired && Value == string.Empty)
            {
                errProvider.SetError(DataControl, ResourceHelper.GetString("ValueIsRequired"));
                return false;
            }
            //numerical range validation
            string dataType = Column.ColumnDataType == null ? string.Empty : Column.ColumnDataType;

            if (dataType.ToUpper() == "NUMBER" || dataType.ToUpper() == "CURRENCY")
            {
                if (Value == string.Empty && Column.IsRequired == false)
                    return true;

                // Setting all 96 integer bits with scale 0 gives decimal.MinValue and
                // decimal.MaxValue, which are the bounds used when the column defines no range.
                decimal min = new decimal(-1, -1, -1, true, 0);
                decimal max = new decimal(-1, -1, -1, false, 0);
                // An equal minimum and maximum, e.g. both 0, means no range is configured.
                if (Column.MaximumValue != Column.MinimumValue)
                {
                    // The doubles are round-tripped through strings, exponent form included.
                    min = decimal.Parse(Column.MinimumValue.ToString(), System.Globalization.NumberStyles.Float);
                    max = decimal.Parse(Column.MaximumValue.ToString(), System.Globalization.NumberStyles.Float);
                }

                // The message is built once, so parse failures and out-of-range values show the
                // same text.
                string errorMsg = string.Format(ResourceHelper.GetString("RangeError"), min, max);
                decimal number;
                if (!decimal.TryParse(Value, out number))
                {
                    errProvider.SetError(DataControl, errorMsg);
                    return false;
                }
                if (number < min || number > max)
                {
                    errProvider.SetError(DataControl, errorMsg);
                    return false;
                }

                // A DecimalPlaces value of -1 means five places, e.g. 3.14159265 becomes
                // "3.14159"; with 2 places, 12.5 becomes "12.50". The result replaces
                // DataControl.Text.
                int decimalPlaces = 0;
                if (Column.DecimalPlaces == -1)
                    decimalPlaces = 5;
                else
                    decimalPlaces = Column.DecimalPlaces;

                string formatString = string.Format("f{0}", decimalPlaces);

                DataControl.Text = number.ToString(formatString);
            }
            return true;
        }

        /// <summary>
        /// Sizes the snippet to 200 pixels high at the image's aspect ratio, scaled down to fit the
        /// row width minus the label minus 20. For example, an 800 by 400 image in a 415-wide row
        /// with a 150 label has a margin of 245, so shrink is 245/400 = 0.6125, giving 122 high and
        /// 245 wide.
        /// </summary>
        protected void CenterDataControl()
        {
            if (DataControl == null) return;

            //resize the Snippet
            if (_pboxSnippet.Image != null)
            {
                double ar = (double)_pboxSnippet.Image.Width / (double)_pboxSnippet.Image.Height;

                double Margin = (this.Width - _idxLabel.Width - 20);
                double h = 200;
                double w = h * ar;
                if (w > Margin)
                {
                    double shrink = Margin / w;
                    h *= shrink;
                    w = h * ar;
                }

                _pboxSnippet.Width = (int)w;
                _pboxSnippet.Height = (int)h;
                _pboxSnippet.Visible = true;

            }
            else
                _pboxSnippet.Visible = false;


            // Without a snippet, the row is at least 28 high plus 20, with the data control
            // centred vertically; e.g. a 21-high control gives a height of 48 and a Top of 24 - 10
            // = 14.
            if (_pboxSnippet.Image == null)
            {
                this.Height = 28;
                if (DataControl.Height > this.Height)
                    this.Height = DataControl.Height;
                this.Height = this.Height + 20;
                int yOffset = (this.Height / 2) - (DataControl.Height / 2);
                DataControl.Top = yOffset;
            }
            else
            {
                // With a snippet, the snippet is centred horizontally in the space right of the
                // label, the data control sits 5 pixels below it, and the row height adds up the
                // pieces with 5-pixel gaps.
                int xOffset = (this.Width - _idxLabel.Width - _pboxSnippet.Width) / 2;
                _pboxSnippet.Top = _idxLabel.Top + 5;
                _pboxSnippet.Left = _idxLabel.Right + xOffset;
                DataControl.Top = _pboxSnippet.Bottom + 5;
                this.Height = 5 + _pboxSnippet.Height + 5 + DataControl.Height + 5;
                this.Refresh();
            }

        }


        #region Autoselection of value - [Dev40051854]
        // Set events on all editable controls to highlight 
        // the current input value.  THis makes it easier to modify the
        // existing value on focus.
        private void SetGotFocusEvents(Control dataControl)
        {
            // Recurses through every child, so editable controls nested in a panel, such as a
            // multi-choice fill-in text box, also get the handler.
            if (IsEditableControl(dataControl))
                AddGotFocusHandler(dataControl);
            
            if (dataControl.Controls == null)
                return;

            foreach (Control ctl in dataControl.Controls)
                SetGotFocusEvents(ctl);

        }

        // Add a GotFocus event handler to a very specific control
        // type.  Edit if you need more types to select the text
        private void AddGotFocusHandler(Control ctl)
        {
            ctl.GotFocus += new EventHandler(dataControl_GotFocus);
        }

        // Special handler to select the text at focus.
        private void dataControl_GotFocus(object sender, EventArgs e)
        {
            TextBox txt = null;
            NumericUpDown nud = null;
            // Both branches select the whole text, TextBox through SelectionStart and
            // SelectionLength and NumericUpDown through Select; any exception is swallowed.
            try
            {
                if (sender is TextBox)
                {
                    txt = (TextBox)sender;
                    txt.SelectionStart = 0;
                    txt.SelectionLength = txt.Text.Length;
                }
                else
                    if (sender is NumericUpDown)
                    {
                        nud = (NumericUpDown)sender;
                        nud.Select(0, nud.Text.Length);
                    }
            }
            catch { }
        }
        // List the controls that should function this way
        private bool IsEditableControl(Control ctl)
        {
            // Only TextBox and NumericUpDown qualify, so a MaskedTextBox or ComboBox data control
            // gets no select-all on focus.
            if (ctl is TextBox || ctl is NumericUpDown)
                return true;

            return false;
        }
        #endregion 


        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_pboxSnippet != null)
                {
                    if (_pboxSnippet.Image != null)
                    {
                        try
                        {
                            _pboxSnippet.Image.Dispose();
                            _pboxSnippet.Image = null;
                        }
                        catch { }
                    }
                    if (!_pboxSnippet.IsDisposed)
                        _pboxSnippet.Dispose();
                }

                if (_dataControl != null && !_dataControl.IsDisposed)
                {
                    // The loop runs backwards because disposing a child control removes it from
                    // its parent's Controls collection, which would shift later indices in a
                    // forward loop.
                    for ( int i=_dataControl.Controls.Count-1; i >= 0; i--)
                    {
                        if (!_dataControl.Controls[i].IsDisposed)
                            _dataControl.Controls[i].Dispose();
                    }
                    _dataControl.Dispose();
                }

                if (components != null)
                {
                    for(int i=components.Components.Count-1; i>=0; i--)
                        components.Components[i].Dispose();
                    components.Dispose();
                }

                if (_idxLabel != null && !_idxLabel.IsDisposed)
                    _idxLabel.Dispose();

                base.Dispose(disposing);
            }
        }

    }
}
