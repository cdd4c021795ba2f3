using System;
using System.Globalization;
using System.Windows.Forms;
using AlvaDor.Schema.Client;
using Xunit;

// The Windows Forms tests share one UI thread's worth of state, so they run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AlvaDor.Schema.WinControls.Tests
{
    internal static class Fields
    {
        /// <summary>A site that is never reached; the controls only read its type.</summary>
        internal static readonly Site Offline = new Site("http://127.0.0.1:9/");

        internal static readonly DocumentClassBase Class = new DocumentClassBase();

        internal static ColumnBase Column(string type, bool required = false, string defaultValue = "")
        {
            return new ColumnBase { Name = type + "Field", IndexLabel = type, ColumnDataType = type, IsRequired = required, DefaultValue = defaultValue, DecimalPlaces = -1 };
        }

        /// <summary>Runs a step under the named culture.</summary>
        internal static void InCulture(string name, Action step)
        {
            CultureInfo before = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new CultureInfo(name);
            try
            {
                step();
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = before;
            }
        }

        /// <summary>Runs a modal step: when the dialog opens, act on it from its own message loop.</summary>
        internal static void WhenShown(string formName, Action<Form> act)
        {
            Timer timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form.Name != formName) continue;
                    timer.Stop();
                    act(form);
                    return;
                }
            };
            timer.Start();
        }
    }

    /// <summary>A NumericControl that tells the error its ErrorProvider shows.</summary>
    internal class ProbedNumericControl : NumericControl
    {
        internal ProbedNumericControl(ColumnBase col) : base(Fields.Offline, Fields.Class, col) { }
        internal string Error { get { return errProvider.GetError(DataControl); } }
    }
}
