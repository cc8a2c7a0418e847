namespace iExplorer.Lib
{
    /// <summary>
    /// Whether an item passes the filter.
    /// </summary>
    public delegate bool ItemFitlerDelegate(object item);

    /// <summary>
    /// Whether the filter is off (then every item passes without being tested).
    /// </summary>
    public delegate bool IsUnfitlerDelegate();
}
