using System;
using System.Windows.Forms;
using AlvaDor.Schema.Client;
using System.Globalization;

namespace AlvaDor.Schema.WinControls
{
    public class NumericControl : IndexControlBase
    {

        public NumericControl(Site site, DocumentClassBase dc, ColumnBase col)
            : base(site, dc, col) { }

        public override string Value
        {
            get
            {
                return DataControl.Text;
            }
            set
            {
                decimal nResult;
                int decPlaces = 0;

                if (string.IsNullOrEmpty(value))
                {
                    DataControl.Text = string.Empty;
                    return;
                }

                // A DecimalPlaces of -1 means five places are shown.
                if (_col.DecimalPlaces == -1)
                {
                    decPlaces = 5;
                }
                else
                {
                    decPlaces = _col.DecimalPlaces;
                }
                // Fixed-point format: with two places, 1234.5 becomes "1234.50".
                string formattedNumberString = String.Format("f{0}", decPlaces);

                // Input is parsed in the current culture, the form the text below is written in,
                // and else as en-US, so "1,234.5" reads as 1234.5. The default is en-US. If it also
                // fails to parse, the value is zero.
                if (!decimal.TryParse(value, NumberStyles.Number, CultureInfo.CurrentCulture, out nResult) && !decimal.TryParse(value, NumberStyles.Number, new System.Globalization.CultureInfo("en-US"), out nResult))
                {
                    // If value is not numeric, attempt to set it to the default value
                    decimal.TryParse(_col.DefaultValue, NumberStyles.Number, new System.Globalization.CultureInfo("en-US"), out nResult);
                }

                //check the value is in range
                //if no config selected then no range checking
                if (_col.MinimumValue.ToString() != _col.MaximumValue.ToString())
                {
                    // When the limits differ, an out-of-range value leaves the box's previous text
                    // unchanged.
                    if ((nResult >= Decimal.Parse(_col.MinimumValue.ToString(), NumberStyles.Float)) && (nResult <= Decimal.Parse(_col.MaximumValue.ToString(), NumberStyles.Float)))
                    {
                        DataControl.Text = nResult.ToString(formattedNumberString);
                    }
                }
                else
                {
                    DataControl.Text = nResult.ToString(formattedNumberString);
                }
            }
        }



        public override bool ValidateControl()
        {
            // Only the requirement check runs here. The error mark is cleared only when it passes.
            bool retVal = ValidateRequirement();
            if (!retVal)
                return retVal;
            if (retVal)
                errProvider.SetError(DataControl, string.Empty);

            return retVal;
        }

        protected override void GenerateDataControl(Boolean isImagingSite)
        {
            TextBoxBase txtBox = new TextBox();

            txtBox.MaxLength = 255;
            // The box starts with the default as raw text, not yet formatted.
            txtBox.Text = _col.DefaultValue;
            this.DataControl = txtBox;
        }
    }
}
