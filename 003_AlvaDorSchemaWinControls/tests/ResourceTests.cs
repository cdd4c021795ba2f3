/*
 * Checks two pieces of shared plumbing in the controls. One is how ResourceHelper falls back when
 * it looks up a text. The other is how NumericUpDownEx treats typed text that lies outside its
 * range once the edit text is validated.
 */
using System.Globalization;
using System.Windows.Forms;
using Xunit;

namespace AlvaDor.Schema.WinControls.Tests
{
    public class ResourceTests
    {
        [Fact]
        public void StringByKeyThenEnglishThenTheKey()
        {
            // Culture is static state shared with other tests, so the finally puts it back.
            CultureInfo before = ResourceHelper.Culture;
            try
            {
                Assert.Equal("A value is required.", ResourceHelper.GetString("ValueIsRequired"));
                // Under de-DE the key None is expected to give the English "(None)", and an
                // unknown key gives its own name from GetString but null from GetEnglishString.
                ResourceHelper.Culture = new CultureInfo("de-DE");
                Assert.Equal("(None)", ResourceHelper.GetString("None"));
                Assert.Equal("NoSuchKey", ResourceHelper.GetString("NoSuchKey"));
                Assert.Null(ResourceHelper.GetEnglishString("NoSuchKey"));
            }
            finally
            {
                ResourceHelper.Culture = before;
            }
        }

        private class TypedUpDown : NumericUpDownEx
        {
            internal void LeaveText() { ValidateEditText(); }
        }

        [Fact]
        public void OutOfRangeTypedTextStaysVisible()
        {
            TypedUpDown upDown = new TypedUpDown { Minimum = 0, Maximum = 10 };
            // With Maximum 10, typed 50 clamps Value to 10 but leaves the text 50 on screen, while
            // an in-range 7 shows as typed.
            upDown.Text = "50";
            upDown.LeaveText();
            Assert.Equal(10, upDown.Value);
            Assert.Equal("50", upDown.Text);
            upDown.Text = "7";
            upDown.LeaveText();
            Assert.Equal("7", upDown.Text);
        }
    }
}
