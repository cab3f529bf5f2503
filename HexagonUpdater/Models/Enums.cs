namespace HexagonUpdater.Models.Enums
{
    /// <summary>
    /// The catalogs a client can follow; anything but BasicCatalog needs edit mode.
    /// </summary>
    public enum Catalogs
    {
        BasicCatalog,
        DevCatalog
    }

    /// <summary>
    /// Scopes the product lists can be viewed in.
    /// </summary>
    public enum ViewScopes
    {
        All,
        Installed
    }
}
