/*
 * Shows a window of index controls for one document class, which is named on the command line
 * together with the site URL. Whenever a property changes in the PropertyGrid, LoadFields builds a
 * new Site from the settings, looks up the class and adds one control per column. A column is
 * skipped when its data type has no control or when it is hidden for indexing. Validate runs each
 * control's own validation, writes each name and value to the console and shows the number of
 * failures.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Net;
using System.Windows.Forms;
using AlvaDor.Schema.Client;
using AlvaDor.Schema.WinControls;

// A window with one index control for each column of a document class that a control serves,
// a Validate button, and a PropertyGrid over the window's settings, from which its Site is built.
internal class ExampleSettings
{
    public string Url { get; set; }

    public string DocumentClass { get; set; }

    [TypeConverter(typeof(LocalizedEnumConverter))]
    public SiteType SiteType { get; set; }

    [Editor(typeof(CredentialEditor), typeof(UITypeEditor))]
    public NetworkCredential Credentials { get; set; }
}

internal class IndexForm : Form
{
    private readonly ExampleSettings _settings;
    private readonly FlowLayoutPanel _fields = new FlowLayoutPanel();
    private readonly Label _status = new Label();

    public IndexForm(ExampleSettings settings)
    {
        _settings = settings;
        Text = "Index fields";
        ClientSize = new Size(760, 640);

        PropertyGrid grid = new PropertyGrid { SelectedObject = settings, Dock = DockStyle.Right, Width = 300 };
        // Every change rebuilds all fields with a new Site, so nothing read by an earlier load is
        // kept.
        grid.PropertyValueChanged += (s, e) => LoadFields();
        Button validate = new Button { Text = "Validate", Dock = DockStyle.Bottom };
        validate.Click += (s, e) => Validate_Click();
        _status.Dock = DockStyle.Bottom;
        _fields.Dock = DockStyle.Fill;
        _fields.FlowDirection = FlowDirection.TopDown;
        _fields.WrapContents = false;
        _fields.AutoScroll = true;
        Controls.Add(_fields);
        Controls.Add(validate);
        Controls.Add(_status);
        Controls.Add(grid);
        LoadFields();
    }

    private void LoadFields()
    {
        _fields.Controls.Clear();
        // The grid's credential editor hands back encrypted credentials, so they are decrypted
        // before use, and the default credentials are taken when none are set.
        ICredentials creds = _settings.Credentials == null ? CredentialCache.DefaultCredentials : Encryption.DecryptCredentials(_settings.Credentials);
        // With SiteType left at Unknown, the constructor without a kind is used, so no kind is
        // forced on the Site.
        Site site = _settings.SiteType == SiteType.Unknown ? new Site(_settings.Url, creds) : new Site(_settings.Url, creds, _settings.SiteType);
        DocumentClassBase dc = site.GetDocumentClassByName(_settings.DocumentClass);
        _status.Text = dc == null ? "No document class " + _settings.DocumentClass + ": " + site.ErrorMessage : dc.DisplayName + " from " + site.SiteSchemaType;
        if (dc == null) return;
        foreach (ColumnBase col in dc.Columns)
        {
            IndexControlBase control = Create(site, dc, col);
            // The control is built before the hidden check, so controls for hidden columns are
            // created and then dropped.
            if (control == null || col.IsIndexHidden) continue;
            // The host places the data control beside the label.
            control.DataControl.Left = control.IndexLabel.Right + 5;
            // The data control fills the rest of the row, less 10: with a control 400 wide and a
            // label ending at 100, Left is 105 and Width is 285.
            control.DataControl.Width = control.Width - control.DataControl.Left - 10;
            _fields.Controls.Add(control);
        }
    }

    private static IndexControlBase Create(Site site, DocumentClassBase dc, ColumnBase col)
    {
        // Any type that is not listed gives null, so its column is left out, and Lookup and User
        // columns share LookupControl.
        switch (col.ColumnDataType)
        {
            case "Boolean": return new BooleanControl(site, dc, col);
            case "Number": return new NumericControl(site, dc, col);
            case "Currency": return new CurrencyControl(site, dc, col);
            case "DateTime": return new DateControl(site, dc, col);
            case "Lookup":
            case "User": return new LookupControl(site, dc, col);
            case "MultiChoice": return new MultiChoiceControl(site, dc, col);
            default: return null;
        }
    }

    private void Validate_Click()
    {
        int failed = 0;
        // The cast holds because LoadFields adds only IndexControlBase controls to _fields.
        foreach (IndexControlBase control in _fields.Controls)
        {
            if (!control.ValidateControl()) failed++;
            Console.WriteLine(control.Column.Name + " = '" + control.Value + "'");
        }
        _status.Text = failed == 0 ? "All values are valid" : failed + " value(s) not valid";
        Console.WriteLine(_status.Text);
    }
}

internal static class Program
{
    [STAThread]
    private static int Main(string[] args)
    {
        // With fewer than two arguments, the usage line is printed and the exit code is 2.
        if (args.Length < 2)
        {
            Console.WriteLine("usage: IndexControlsExample SITE-URL DOCUMENT-CLASS");
            return 2;
        }
        // Run blocks until the window closes, and SiteType keeps its default until it is changed
        // in the grid.
        Application.Run(new IndexForm(new ExampleSettings { Url = args[0], DocumentClass = args[1] }));
        return 0;
    }
}
