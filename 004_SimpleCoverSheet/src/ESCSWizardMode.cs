namespace SimpleCoverSheet
{
    /// <summary>
    /// What a wizard is opened for. The files name each mode by several names; the names of one
    /// mode share one value: inserting a new item, editing an existing one, configuring or running
    /// a template, and an item whose kind is already set.
    /// </summary>
    public enum ESCSWizardMode
    {
        InsertControl = 0,
        InsertMode = InsertControl,
        Init = InsertControl,
        modeAdd = InsertControl,
        wmCreate = InsertControl,

        EditControl = 1,
        Layout = EditControl,
        Update = EditControl,
        wmUpdate = EditControl,

        Customization = 2,
        scsExportWizard = Customization,
        FinishAfterLastPage = Customization,
        Design = Customization,
        smEditExisting = Customization,
        wmEditActionMode = Customization,
        scsViewOnly = Customization,

        PreparedMode = 3
    }
}
