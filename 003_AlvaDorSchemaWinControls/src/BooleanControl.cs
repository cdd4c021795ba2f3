/*
 * Shows a schema column as a check box and passes its state as text. GenerateDataControl builds
 * the box and sets DataControl, and the Value property reads and writes that box by casting
 * DataControl to CheckBox. Text goes in leniently and always comes back out as "true" or "false".
 */
using AlvaDor.Schema.Client;
using System.Windows.Forms;

namespace AlvaDor.Schema.WinControls
{
    public class BooleanControl : IndexControlBase
    {
        public BooleanControl(Site site, DocumentClassBase dc, ColumnBase col)
            : base(site, dc, col)
        {
        }

        public override string Value
        {
            get
            {
                // Only these two lowercase strings come out, and the setter reads both back to the
                // same state.
                if (((CheckBox)DataControl).Checked)
                    return "true";
                else return "false";
            }
            set
            {
                // Case does not matter, so "Yes", "TRUE" and "1" all check the box, and any other
                // text unchecks it.
                if (value.ToUpper() == "TRUE" || value.ToUpper() == "YES" || value.ToUpper() == "1")
                    ((CheckBox)DataControl).Checked = true;
                else
                    ((CheckBox)DataControl).Checked = false;
            }
        }

        public override bool ValidateControl()
        {
            // A check box cannot hold a value that is out of range, so it always passes.
            return true;
        }

        protected override void GenerateDataControl(bool isImagingSite)
        {
            CheckBox chk = new CheckBox();
            // A column default of "1", "yes" or "true" in any case starts the box checked, as the
            // Value setter reads them. A null default leaves it unchecked.
            string def = _col.DefaultValue == null ? string.Empty : _col.DefaultValue.ToUpper();
            if (def == "1" || def == "YES" || def == "TRUE")
                chk.Checked = true;
            else
                chk.Checked = false;

            DataControl = chk;
        }
    }
}
