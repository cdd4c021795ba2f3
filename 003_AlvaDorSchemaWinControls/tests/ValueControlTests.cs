/*
 * Pins down how each value control reads a column's default and the strings assigned to its Value,
 * and what text it gives back: booleans, numbers, currency, dates, multi-choice and lookup. Within
 * a test the assignments build on one another, so a step's expected text depends on what earlier
 * steps left behind, including changes made to the ColumnBase after the control was built. All
 * tests but the lookup one build on the Offline site and the shared document class. The lookup
 * test reaches a schema server at SCHEMA_SERVER_URL, falling back to a fixed local port.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using AlvaDor.Schema.Client;
using Xunit;
using static AlvaDor.Schema.WinControls.Tests.Fields;

namespace AlvaDor.Schema.WinControls.Tests
{
    public class ValueControlTests
    {
        [Fact]
        public void BooleanStartsFromTheDefaultAndReadsTrueYesAndOne()
        {
            // YES and true both count as a set default, whatever their case, and a null default
            // reads as false.
            Assert.Equal("true", new BooleanControl(Offline, Class, Column("Boolean", false, "YES")).Value);
            Assert.Equal("true", new BooleanControl(Offline, Class, Column("Boolean", false, "true")).Value);
            Assert.Equal("false", new BooleanControl(Offline, Class, Column("Boolean", false, null)).Value);
            BooleanControl control = new BooleanControl(Offline, Class, Column("Boolean", false, "0"));
            Assert.Equal("false", control.Value);
            // Each yes-word is assigned after false, so a real change is seen; on is not among the
            // accepted words and reads false.
            foreach (string yes in new[] { "TRUE", "yes", "1" })
            {
                control.Value = "false";
                control.Value = yes;
                Assert.Equal("true", control.Value);
            }
            control.Value = "on";
            Assert.Equal("false", control.Value);
        }

        [Fact]
        public void NumberIsFormattedByDecimalPlacesAndKeptInRange()
        {
            ColumnBase col = Column("Number", false, "7");
            col.DecimalPlaces = 2;
            NumericControl control = new NumericControl(Offline, Class, col);
            // The default comes back as given, 7, although later assignments are padded to two
            // places.
            Assert.Equal("7", control.Value);
            // The group separator is read: 1,234.5 becomes 1234.50, with two decimals and no
            // separator.
            control.Value = "1,234.5";
            Assert.Equal("1234.50", control.Value);
            // Text that is no number falls back to the default, here padded to 7.00.
            control.Value = "abc";
            Assert.Equal("7.00", control.Value);
            // DecimalPlaces -1 gives five decimals, so 3.25 reads back as 3.25000.
            col.DecimalPlaces = -1;
            control.Value = "3.25";
            Assert.Equal("3.25000", control.Value);
            // Once the range is 1 to 10, 11 is refused and the earlier 3.25000 stays; an empty
            // string then clears the value.
            col.MinimumValue = 1;
            col.MaximumValue = 10;
            control.Value = "11";
            Assert.Equal("3.25000", control.Value);
            control.Value = "";
            Assert.Equal("", control.Value);
            // Under a comma culture the text read back sets the same number again.
            col.DecimalPlaces = 2;
            InCulture("de-DE", () =>
            {
                control.Value = "3,5";
                control.Value = control.Value;
                Assert.Equal("3,50", control.Value);
            });
        }

        [Fact]
        public void NumberValidationChecksRequiredRangeAndReformats()
        {
            ColumnBase col = Column("Number", true);
            col.MinimumValue = 0;
            col.MaximumValue = 100;
            ProbedNumericControl control = new ProbedNumericControl(col);
            // The empty required value fails with the required message.
            Assert.False(control.ValidateControl());
            Assert.Equal("A value is required.", control.Error);
            // 150 is above the maximum of 100, so the range message names both limits.
            control.DataControl.Text = "150";
            Assert.False(control.ValidateControl());
            Assert.Equal(string.Format("The value must be a number from {0} to {1}.", 0, 100), control.Error);
            control.DataControl.Text = "abc";
            Assert.False(control.ValidateControl());
            // Fields.Column sets DecimalPlaces to -1, so a valid 3.14159265 is rewritten to five
            // decimals, 3.14159, and the error is cleared.
            control.DataControl.Text = "3.14159265";
            Assert.True(control.ValidateControl());
            Assert.Equal("3.14159", control.Value);
            Assert.Equal("", control.Error);
            // Equal limits put no bound on the value; an optional empty value is valid.
            col.MaximumValue = 0;
            col.IsRequired = false;
            control.DataControl.Text = "-99999";
            Assert.True(control.ValidateControl());
            control.DataControl.Text = "";
            Assert.True(control.ValidateControl());
            // Limits that print in exponent form are still read.
            col.MaximumValue = 1e20;
            control.DataControl.Text = "5";
            Assert.True(control.ValidateControl());
        }

        [Fact]
        public void CurrencyReadsCurrencyTextWithTheSameRules()
        {
            // The currency default is 2, shown with two places.
            ColumnBase col = Column("Currency", true, "2");
            col.DecimalPlaces = 2;
            col.MinimumValue = 0;
            col.MaximumValue = 5000;
            CurrencyControl control = new CurrencyControl(Offline, Class, col);
            // The currency sign and group separator are stripped, so $1,234.5 becomes 1234.50.
            control.Value = "$1,234.5";
            Assert.Equal("1234.50", control.Value);
            // -5 lies below the minimum of 0 and gives 2.00, the default in two places, rather
            // than keeping 1234.50; $9,999.00 lies above 5000 and leaves 2.00 as well.
            control.Value = "-5";
            Assert.Equal("2.00", control.Value);
            control.Value = "$9,999.00";
            Assert.Equal("2.00", control.Value);
            // The 2.00 shown validates, while typed 6000, over the 5000 limit, fails.
            Assert.True(control.ValidateControl());
            control.DataControl.Text = "6000";
            Assert.False(control.ValidateControl());
            // Under de-DE the comma is the decimal sign, so 1234,5 reads as 1234.5, and assigning
            // its own text back keeps 1234,50.
            InCulture("de-DE", () =>
            {
                control.Value = "1234,5";
                control.Value = control.Value;
                Assert.Equal("1234,50", control.Value);
            });
        }

        [Fact]
        public void DateDefaultsEmptyBoxAndValueWithoutTime()
        {
            // [today] gives today's date at midnight in the sortable "s" format.
            DateControl today = new DateControl(Offline, Class, Column("DateTime", false, "[today]"));
            Assert.Equal(DateTime.Today.ToString("s"), today.Value);
            // A plain date default is that day, also in a zone ahead of universal time.
            string zone = Environment.GetEnvironmentVariable("TZ");
            // TZ is set to a zone ahead of UTC only while the control is built, and
            // ClearCachedData makes TimeZoneInfo pick up each change; the date must still read 5
            // March afterwards.
            Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo");
            TimeZoneInfo.ClearCachedData();
            DateControl dated;
            try
            {
                dated = new DateControl(Offline, Class, Column("DateTime", false, "2024-03-05"));
            }
            finally
            {
                Environment.SetEnvironmentVariable("TZ", zone);
                TimeZoneInfo.ClearCachedData();
            }
            Assert.Equal("2024-03-05T00:00:00", dated.Value);
            // The time in the assigned text is dropped, so 13:45 on 1 July reads back as midnight.
            dated.Value = "2024-07-01 13:45";
            Assert.Equal("2024-07-01T00:00:00", dated.Value);

            // An optional column whose default is no date starts empty with its Empty box ticked;
            // assigning a date unticks it, and an empty string empties the value again.
            DateControl optional = new DateControl(Offline, Class, Column("DateTime", false, "soon"));
            CheckBox empty = optional.DataControl.Controls.OfType<CheckBox>().Single();
            Assert.Equal("Empty", empty.Text);
            Assert.True(empty.Checked);
            Assert.Equal("", optional.Value);
            optional.Value = "2024-07-01";
            Assert.False(empty.Checked);
            optional.Value = "";
            Assert.Equal("", optional.Value);

            // A required column gets no Empty box, and text that is no date leaves the value at
            // 2024-03-05.
            DateControl required = new DateControl(Offline, Class, Column("DateTime", true, "2024-03-05"));
            Assert.Empty(required.DataControl.Controls.OfType<CheckBox>());
            required.Value = "not a date";
            Assert.Equal("2024-03-05T00:00:00", required.Value);
            // A null default on an optional column also reads as empty.
            Assert.Equal("", new DateControl(Offline, Class, Column("DateTime", false, null)).Value);
        }

        [Fact]
        public void MultiChoiceValueWithFillIns()
        {
            // The default paper matches the Paper choice despite its case and comes back in the
            // choice's own spelling, wrapped in ;# markers.
            ColumnBase col = Column("MultiChoice", false, "paper");
            col.Choices = new[] { "Urgent", "Paper", "Email" };
            col.AllowFillIns = true;
            MultiChoiceControl control = new MultiChoiceControl(Offline, Class, col);
            Assert.Equal(";#Paper;#", control.Value);
            // The value comes back in the order of Choices, Urgent before Email, with the unknown
            // By hand appended as a fill-in and shown in the enabled fill-in box.
            control.Value = "Email;#Urgent;#By hand";
            Assert.Equal(";#Urgent;#Email;#By hand;#", control.Value);
            TextBox fillIn = control.DataControl.Controls.OfType<TextBox>().Single();
            Assert.Equal("By hand", fillIn.Text);
            Assert.True(fillIn.Enabled);
            // Lower-case urgent is kept as typed, as a fill-in. Once AllowFillIns is turned off,
            // the same control reads empty without a new assignment.
            control.Value = ";#urgent;#";
            Assert.Equal(";#urgent;#", control.Value);
            col.AllowFillIns = false;
            Assert.Equal("", control.Value);
            control.Value = "";
            Assert.Equal("", control.Value);
            // A null default gives an empty value.
            col.DefaultValue = null;
            Assert.Equal("", new MultiChoiceControl(Offline, Class, col).Value);
        }

        [Fact]
        public void LookupListsTheSitesChoicesWithABlankForOptionalColumns()
        {
            // The site path carries a new GUID on each run.
            string server = Environment.GetEnvironmentVariable("SCHEMA_SERVER_URL") ?? "http://127.0.0.1:8731";
            Site site = new Site(server + "/sites/" + Guid.NewGuid().ToString("N") + "/global/");
            DocumentClassBase dc = site.GetDocumentClassByName("Invoices");
            ColumnBase col = dc.Columns.First(c => c.Name == "Customer");
            LookupControl control = new LookupControl(site, dc, col);
            ComboBox box = (ComboBox)control.DataControl;
            // An optional lookup lists a (None) entry before the site's three choices and starts
            // empty.
            Assert.Equal(new[] { "(None)", "ACME", "Globex", "Initech" }, box.Items.Cast<LookupItem>().Select(i => i.Value).ToArray());
            Assert.Equal("", control.Value);
            // Value is the lookup id: 2 selects Globex, an id with no item (99) keeps 2, and an
            // empty string clears it.
            control.Value = "2";
            Assert.Equal("Globex", box.Text);
            Assert.Equal("2", control.Value);
            control.Value = "99";
            Assert.Equal("2", control.Value);
            control.Value = "";
            Assert.Equal("", control.Value);
            // A required column gets no blank entry, so it has three items and starts on the first
            // id, 1.
            col.IsRequired = true;
            LookupControl required = new LookupControl(site, dc, col);
            Assert.Equal("1", required.Value);
            Assert.Equal(3, ((ComboBox)required.DataControl).Items.Count);
        }
    }
}
