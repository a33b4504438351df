namespace SimpleCoverSheetShared
{
    /// <summary>True while the designer loads a cover sheet.</summary>
    public static class LoaderStatus
    {
        public static bool isLoading;
    }
}
