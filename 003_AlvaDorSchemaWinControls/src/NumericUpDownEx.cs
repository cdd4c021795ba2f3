/*
 * Keeps an out-of-range number typed into the control visible, instead of letting the base
 * edit-text refresh overwrite it.
 */
using System.Windows.Forms;

namespace AlvaDor.Schema.WinControls
{
    public class NumericUpDownEx : NumericUpDown
    {
        protected override void UpdateEditText()
        {
            // Captured before the base call, which rewrites the child text box; e.g. Maximum 100
            // and typed "250" gets restored, non-numeric text does not.
            string originalString = this.Controls[1].Text;

            base.UpdateEditText();

            decimal decimalValue;

            if (decimal.TryParse(originalString, out decimalValue))
            {
                if (decimalValue < this.Minimum || decimalValue > this.Maximum)
                {
                    this.Controls[1].Text = originalString;
                }
            }
        }
    }
}
