namespace AlvaDor.Schema.Client
{
    /// <summary>
    /// The kind of source a site's schema comes from.
    /// </summary>
    public enum SiteType
    {
        Unknown,
        AlvaDorGlobal,
        SharePoint2003,
        SharePoint2007,
        SharePoint2007ObjectModel,
        ImagingSite
    }
}
