/*
 * Index field shown as a drop-down list of lookup items that the site supplies for the document
 * class and column. Reading Value returns the selected item's Id as text; writing it selects the
 * first item whose Id text matches. The blank entry stands for an empty value in both directions.
 * Optional columns get that blank entry first and selected, while required ones preselect the
 * first choice.
 */
using System.Collections.Generic;
using System.Text;
using AlvaDor.Schema.Client;
using System.Windows.Forms;

namespace AlvaDor.Schema.WinControls
{
    public class LookupControl : IndexControlBase
    {
        /// <summary>
        /// Field initializers run before the base constructor, so this text is ready when
        /// GenerateDataControl runs inside it.
        /// </summary>
        private string BLANKVALUE = ResourceHelper.GetString("None");

        public LookupControl(Site site, DocumentClassBase dc, ColumnBase col)
            : 
            base(site, dc, col)
        {
        }

        public override string Value
        {
            get
            {
                return GetLookupValue();
            }
            set
            {
                SetLookupValue(value);
            }
        }

        private string GetLookupValue()
        {
            ComboBox box = (ComboBox)DataControl;
            LookupItem item = null;

            if (box.SelectedItem == null)
                return string.Empty;
            
            item = (LookupItem)box.SelectedItem;

            // The blank entry is recognised by its display text, not by its Id of -1.
            if (item.Value != BLANKVALUE)
                return item.Id.ToString();
            else
                return string.Empty;
        }

        private void SetLookupValue(string value)
        {
            ComboBox box = (ComboBox)DataControl;
            LookupItem item = null;

            foreach (object obj in box.Items)
            {
                item = (LookupItem)obj;

                // An empty value selects the blank entry; a value that matches nothing leaves the
                // current selection as it was.
                if (item.Id.ToString() == value
                    || (value == string.Empty
                    && item.Value == BLANKVALUE
                    ))
                {
                    box.SelectedItem = obj;
                    break;
                }
            }
        }

        public override bool ValidateControl()
        {
            return ValidateRequirement();
        }

        protected override void GenerateDataControl(bool isImagingSite)
        {
            int choiceIndex = 0;
            LookupItem blank = new LookupItem();
            blank.Id = -1;
            blank.Value = BLANKVALUE;

            ComboBox box = new ComboBox();
            System.Collections.Generic.List<LookupItem> availableChoices = null;
            box.DropDownStyle = ComboBoxStyle.DropDownList;
            availableChoices = _site.GetLookupChoices(_docClass, _col);

            if (_col.IsRequired == false)
            {
                //--Add blank entry
                box.Items.Add(blank);
                box.SelectedItem = blank;
            }


            if (availableChoices != null)
            {
                foreach (LookupItem li in availableChoices)
                {
                    box.Items.Add(li);
                    //--set options
                    if (choiceIndex == 0 && _col.IsRequired == true)
                    {
                        // A required column has no blank entry, so the first choice becomes the
                        // default selection.
                        box.SelectedItem = li;
                    }
                    choiceIndex++;
                }
            }

            this.DataControl = box;
        }

		
    }
}
