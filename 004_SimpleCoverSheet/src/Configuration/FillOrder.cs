namespace SimpleCoverSheet.Configuration
{
    /// <summary>How the iteration order of the sheet's populated fields is numbered.</summary>
    public enum FillOrder
    {
        PerElement = 0,
        PerPage = 1,
        Manual = 2
    }
}
