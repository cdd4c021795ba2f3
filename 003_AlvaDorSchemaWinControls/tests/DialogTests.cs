/*
 * Tests the lookup selector dialog, the credential editor and the localized enum converter. The
 * selector tests set values in the "id;#text" form, move items between the two lists with the
 * named buttons, and read back what GetValue gives. The credential tests give WhenShown a callback
 * that fills in the named dialog and clicks one of its buttons, then pass a value through
 * CredentialEditor.EditValue and check that the result is encrypted or unchanged. The enum test
 * reads the converter that the TypeConverter attribute puts on a property.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Windows.Forms;
using AlvaDor.Schema.Client;
using Xunit;
using static AlvaDor.Schema.WinControls.Tests.Fields;

namespace AlvaDor.Schema.WinControls.Tests
{
    public class DialogTests
    {
        /// <summary>
        /// IDs 1, 3, 12, 20 and 21, which the value strings below refer to.
        /// </summary>
        private static readonly List<LookupItem> Choices = new List<LookupItem>
        {
            new LookupItem { Id = 1, Value = "One" }, new LookupItem { Id = 3, Value = "Red" }, new LookupItem { Id = 12, Value = "Blue" },
            new LookupItem { Id = 20, Value = "Green" }, new LookupItem { Id = 21, Value = "Gold" }
        };

        private static ListBox List(Form form, string name) { return (ListBox)form.Controls[name]; }

        private static void Click(Form form, string button) { ((Button)form.Controls[button]).PerformClick(); }

        [Fact]
        public void SelectorTakesAndGivesItsValueForms()
        {
            using (frmMultiChoiceSelectorDialog dialog = new frmMultiChoiceSelectorDialog(Choices))
            {
                dialog.SetValue("3;#Red;#12;#Blue");
                // The chosen items leave the available list, so it keeps One, Green and Gold in
                // their first order.
                Assert.Equal(new object[] { Choices[0], Choices[3], Choices[4] }, List(dialog, "liAvailable").Items.Cast<object>());
                // GetValue writes each chosen item as id and text, with ";#" after each one, the
                // last included.
                Assert.Equal("3;#Red;#12;#Blue;#", dialog.GetValue());
                dialog.SetValue("12");
                Assert.Equal("12", dialog.GetValue());
                // An ID that no choice has gives an empty value.
                dialog.SetValue("2");
                Assert.Equal("", dialog.GetValue());
                Assert.Equal("Select Lookup Items", dialog.Text);
            }
        }

        [Fact]
        public void SelectorMoveButtons()
        {
            using (frmMultiChoiceSelectorDialog dialog = new frmMultiChoiceSelectorDialog(Choices))
            {
                // The dialog is shown so that PerformClick, which acts only on a button that can
                // be selected, raises Click.
                dialog.Show();
                dialog.SetValue("");
                // Index 1 is Red and index 3 is Green in the full available list.
                List(dialog, "liAvailable").SetSelected(1, true);
                List(dialog, "liAvailable").SetSelected(3, true);
                Click(dialog, "btnSelectSelected");
                Assert.Equal("3;#Red;#20;#Green;#", dialog.GetValue());
                Click(dialog, "btnSelectAll");
                // Select all adds the remaining items after those already chosen, in their
                // available order.
                Assert.Equal("3;#Red;#20;#Green;#1;#One;#12;#Blue;#21;#Gold;#", dialog.GetValue());
                List(dialog, "liSelected").SetSelected(0, true);
                // Indexes 0 and 2 of the chosen list are Red and One, which leaves Green, Blue and
                // Gold.
                List(dialog, "liSelected").SetSelected(2, true);
                Click(dialog, "btnDeselectSelected");
                Assert.Equal("20;#Green;#12;#Blue;#21;#Gold;#", dialog.GetValue());
                Click(dialog, "btnDeselectAll");
                Assert.Equal("", dialog.GetValue());
                // Deselecting all puts back every one of the five choices.
                Assert.Equal(5, List(dialog, "liAvailable").Items.Count);
            }
        }

        private static object Edit(object value, string user, string button)
        {
            WhenShown("CredentialEditorDialog", form =>
            {
                // A null user leaves the user name box as the dialog opened it, which lets a test
                // check what the dialog was given.
                if (user != null) form.Controls["txtUserName"].Text = user;
                form.Controls["txtPassword"].Text = "secret";
                Click(form, button);
            });
            return new CredentialEditor().EditValue(null, null, value);
        }

        [Fact]
        public void CredentialEditorHandsBackEncryptedCredentials()
        {
            NetworkCredential edited = (NetworkCredential)Edit(null, "ann", "btnOK");
            // The user name that comes back differs from the one typed, so the editor returns it
            // encrypted.
            Assert.NotEqual("ann", edited.UserName);
            NetworkCredential plain = Encryption.DecryptCredentials(edited);
            Assert.Equal("ann", plain.UserName);
            Assert.Equal("secret", plain.Password);
            // The dialog opens on the decrypted credentials it is given.
            NetworkCredential again = Encryption.DecryptCredentials((NetworkCredential)Edit(edited, null, "btnOK"));
            Assert.Equal("ann", again.UserName);
            // On Cancel the editor returns the very object it was given, not null.
            Assert.Same(edited, Edit(edited, "bo", "btnCancel"));
        }

        private class Settings
        {
            [TypeConverter(typeof(LocalizedEnumConverter))]
            public SiteType Type { get; set; }
        }

        [Fact]
        public void EnumIsShownAndChosenByItsLocalizedName()
        {
            TypeConverter converter = TypeDescriptor.GetProperties(typeof(Settings))["Type"].Converter;
            Assert.Equal("SharePoint 2007", converter.ConvertToString(SiteType.SharePoint2007));
            Assert.Equal(SiteType.AlvaDorGlobal, converter.ConvertFromString("Global index service"));
            // A value can also be chosen by its plain name, here one that has no text of its own.
            Assert.Equal(SiteType.ImagingSite, converter.ConvertFromString("ImagingSite"));
            // The standard values hold all six values of SiteType.
            Assert.Equal(6, converter.GetStandardValues().Count);
        }
    }
}
