namespace SimpleCoverSheet
{
    /// <summary>The editor's two modes: designing the sheet, or filling and printing it.</summary>
    public enum WorkMode
    {
        Design = 0,
        User = 1,
        DesignMode = Design
    }
}
