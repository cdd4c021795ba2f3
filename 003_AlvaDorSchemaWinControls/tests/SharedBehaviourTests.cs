/*
 * Exercises behaviour the field controls share, using NumericControl as the sample. It covers the
 * required star on the label, the layout when a snippet image is stacked above the data control,
 * setting and clearing the error text, when AutoIndexValueChanged fires, and selecting the whole
 * text on focus. Every test builds its control against the Offline site and the shared document
 * class from Fields.
 */
using System.Drawing;
using System.Windows.Forms;
using AlvaDor.Schema.Client;
using Xunit;
using static AlvaDor.Schema.WinControls.Tests.Fields;

namespace AlvaDor.Schema.WinControls.Tests
{
    public class SharedBehaviourTests
    {
        [Fact]
        public void LabelMarksRequiredColumns()
        {
            // A required column puts an asterisk before its IndexLabel text, while the optional
            // one below keeps the plain label as its Text and exposes the column's Name,
            // NumberField, as its AccessibleName.
            Assert.Equal("*Amount", new NumericControl(Offline, Class, new ColumnBase { IndexLabel = "Amount", ColumnDataType = "Number", IsRequired = true, DefaultValue = "" }).IndexLabel.Text);
            NumericControl optional = new NumericControl(Offline, Class, Column("Number"));
            Assert.Equal("Number", optional.Text);
            Assert.Equal("NumberField", optional.AccessibleName);
        }

        [Fact]
        public void SnippetIsStackedAboveTheDataControl()
        {
            NumericControl control = new NumericControl(Offline, Class, Column("Number"));
            int plain = control.Height;
            // Without a snippet the height is the taller of 28 and the data control, plus 20.
            Assert.Equal(System.Math.Max(28, control.DataControl.Height) + 20, plain);
            control.SetSnippet(new Bitmap(400, 100));
            // 245 pixels beside the label: 200 high would be 800 wide, so it shrinks to 245x61.
            PictureBox snippet = (PictureBox)control.Controls["_pboxSnippet"];
            Assert.Equal(new Size(245, 61), snippet.Size);
            Assert.Equal(snippet.Bottom + 5, control.DataControl.Top);
            // With the snippet the height is a 5 margin, the 61-high image, a 5 gap, the data
            // control and a closing 5 margin.
            Assert.Equal(5 + 61 + 5 + control.DataControl.Height + 5, control.Height);
            control.ClearSnippet();
            Assert.Null(snippet.Image);
            Assert.Equal(plain, control.Height);
            // Once the control is only 160 wide, SetSnippet leaves the picture empty, even for a
            // 10x10 bitmap.
            control.Width = 160;
            control.SetSnippet(new Bitmap(10, 10));
            Assert.Null(snippet.Image);
        }

        [Fact]
        public void ErrorsAreSetAndCleared()
        {
            ProbedNumericControl control = new ProbedNumericControl(Column("Number"));
            control.SetError("Wrong");
            Assert.Equal("Wrong", control.Error);
            control.ClearError();
            Assert.Equal("", control.Error);
        }

        [Fact]
        public void AutoIndexEventOnlyForANewNonEmptyValue()
        {
            NumericControl control = new NumericControl(Offline, Class, Column("Number"));
            int raised = 0;
            control.AutoIndexValueChanged += (s, e) => raised++;
            control.SetValueWithAutoIndexEvents("5");
            // 5.00000 counts as the same value as 5, so only the first call raises the event;
            // clearing to empty raises none but still empties the value.
            control.SetValueWithAutoIndexEvents("5.00000");
            Assert.Equal(1, raised);
            control.SetValueWithAutoIndexEvents("");
            Assert.Equal(1, raised);
            Assert.Equal("", control.Value);
        }

        [Fact]
        public void FocusSelectsTheWholeText()
        {
            using (Form form = new Form())
            {
                NumericControl control = new NumericControl(Offline, Class, Column("Number", false, "12345"));
                form.Controls.Add(new TextBox());
                form.Controls.Add(control);
                form.Show();
                // DoEvents lets the form's showing, and later the focus change, be processed
                // before the selection is read.
                Application.DoEvents();
                TextBox box = (TextBox)control.DataControl;
                box.Focus();
                Application.DoEvents();
                // The default 12345 has five characters, so the whole text is selected from 0 to
                // 5.
                Assert.Equal(0, box.SelectionStart);
                Assert.Equal(5, box.SelectionLength);
            }
        }
    }
}
