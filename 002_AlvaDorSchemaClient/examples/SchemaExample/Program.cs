/*
 * Writes one site's schema to the console, then runs a lookup query and a validation query against
 * the first columns that allow them. Exit code 2 means no URL was given and 1 that the site type
 * could not be read. Otherwise it is 0, even when a later call left an error in ErrorMessage.
 */
using System;
using System.Data;
using AlvaDor.Schema.Client;

// For the site URL on the command line: its type, its document classes with their columns, the
// choices of its first lookup column and the values of its first validated column.
internal static class Program
{
    private static int Main(string[] args)
    {
        if (args.Length < 1)
        {
            Console.WriteLine("usage: SchemaExample SITE-URL");
            return 2;
        }
        Site site = new Site(args[0]);
        // The site type is read first, and any exception here ends the run before the classes are
        // fetched.
        try
        {
            Console.WriteLine("site type: " + site.GetRemoteSiteType());
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex.Message);
            return 1;
        }

        ColumnBase lookup = null, validated = null;
        // The lookup column's class is kept because GetLookupChoices takes the class along with
        // the column.
        DocumentClassBase lookupClass = null;
        foreach (DocumentClassBase dc in site.GetDocumentClasses())
        {
            Console.WriteLine("class " + dc.DocumentClassName + " (library " + dc.LibraryName + ", content type " + dc.ContentType + ")");
            foreach (ColumnBase col in dc.Columns)
            {
                Console.WriteLine("  " + col.Name + ": " + col.ColumnDataType + (col.IsRequired ? ", required" : "") + (col.IsIndexHidden ? ", hidden" : ""));
                // User columns are listed from a lookup list too, so either data type qualifies;
                // only the first such column found in the site is kept.
                if (lookup == null && (col.ColumnDataType == "Lookup" || col.ColumnDataType == "User")) { lookup = col; lookupClass = dc; }
                if (validated == null && col.Validation != null) validated = col;
            }
        }
        if (lookup != null)
        {
            Console.Write("choices of " + lookup.Name + ":");
            foreach (LookupItem item in site.GetLookupChoices(lookupClass, lookup))
                Console.Write(" " + item.Id + "=" + item.Value);
            Console.WriteLine();
        }
        if (validated != null)
        {
            DataSet ds = site.ExecuteValidationQuery(validated.Validation);
            Console.Write("valid values of " + validated.Name + ":");
            foreach (DataRow row in ds.Tables[0].Rows)
                Console.Write(" " + row[0]);
            Console.WriteLine();
        }
        if (site.ErrorMessage != string.Empty)
            Console.WriteLine("error: " + site.ErrorMessage);
        return 0;
    }
}
