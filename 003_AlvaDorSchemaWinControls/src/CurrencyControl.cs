using System;
using System.Windows.Forms;
using AlvaDor.Schema.Client;
using System.Globalization;

namespace AlvaDor.Schema.WinControls
{
    public class CurrencyControl : IndexControlBase
    {
        public CurrencyControl(Site site, DocumentClassBase dc, ColumnBase col)
            : base(site, dc, col)
        { }
   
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
                string formattedNumberString = String.Format("f{0}", decPlaces);
                // These styles accept "$1,234.50" in en-US but not a leading minus sign, so "-5"
                // falls back to the default. The current culture, the form the text below is
                // written in, is tried first. The default is parsed as a plain number. If it also
                // fails, the value is zero.
                NumberStyles styles = NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol;
                if (!decimal.TryParse(value, styles, CultureInfo.CurrentCulture, out nResult) && !decimal.TryParse(value, styles, new System.Globalization.CultureInfo("en-US"), out nResult))
                {
                    // Currency column type. 
                    // If value is not currency, attempt to set it to the default value
                    decimal.TryParse(_col.DefaultValue, NumberStyles.Number, new System.Globalization.CultureInfo("en-US"), out nResult);
                }

                // When the limits differ, an out-of-range value leaves the box's previous text
                // unchanged. Equal limits turn range checking off.
                if (_col.MinimumValue.ToString() != _col.MaximumValue.ToString())
                {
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
            txtBox.Text =_col.DefaultValue;
            this.DataControl = txtBox;
        }
    }
}
