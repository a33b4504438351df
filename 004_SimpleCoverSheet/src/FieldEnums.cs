using System.ComponentModel;

using SimpleCoverSheet.Converters;

namespace SimpleCoverSheet
{
    /// <summary>
    /// Kind of a cover-sheet field. The wizard calls a text label scsLabel, the label control
    /// reports scsTextLabel: both names stand for one value.
    /// </summary>
    [TypeConverter(typeof(DescriptionEnumTypeConverterEx))]
    public enum ESCSFieldsTypes
    {
        [Description("EEnumerations_FieldsTypesTextLabel")]
        scsTextLabel = 0,
        [Description("EEnumerations_FieldsTypesTextLabel")]
        scsLabel = scsTextLabel,
        [Description("EEnumerations_FieldsTypesBarcode")]
        scsBarcode = 1
    }

    /// <summary>
    /// Where a label takes its value from. scsNotSet is the blank line to be filled in by hand;
    /// the written label is static text, which the wizard also calls scsStaticLabel.
    /// </summary>
    [TypeConverter(typeof(DescriptionEnumTypeConverterEx))]
    public enum ESCSLabelType
    {
        [Description("EEnumerations_LabelTypeNotSet")]
        scsNotSet = 0,
        [Description("EEnumerations_LabelTypeHandWritten")]
        scsHandWrittenLabel = 1,
        [Description("EEnumerations_LabelTypeHandWritten")]
        scsStaticLabel = scsHandWrittenLabel,
        [Description("EEnumerations_LabelTypeUserInput")]
        scsUserInputLabel = 2,
        [Description("EEnumerations_LabelTypeUserText")]
        scsUserTextLabel = 3,
        [Description("EEnumerations_LabelTypeUserDB")]
        scsUserDBLabel = 4,
        [Description("EEnumerations_LabelTypeTextFile")]
        scsTextFileLabel = 5,
        [Description("EEnumerations_LabelTypePopDB")]
        scsPopDBLabel = 6
    }

    /// <summary>Where a barcode takes its value from.</summary>
    [TypeConverter(typeof(DescriptionEnumTypeConverterEx))]
    public enum ESCSBarcodeType
    {
        [Description("EEnumerations_BarcodeTypeNotSet")]
        scsNotSet = 0,
        [Description("EEnumerations_BarcodeTypeStatic")]
        scsStaticBarcode = 1,
        [Description("EEnumerations_BarcodeTypeUserInput")]
        scsUserInputBarcode = 2,
        [Description("EEnumerations_BarcodeTypeUserText")]
        scsUserTextBarcode = 3,
        [Description("EEnumerations_BarcodeTypeUserDB")]
        scsUserDBBarcode = 4,
        [Description("EEnumerations_BarcodeTypePopText")]
        scsPopTextBarcode = 5,
        [Description("EEnumerations_BarcodeTypePopDB")]
        scsPopDBBarcode = 6
    }

    /// <summary>How a user-selected field offers its list: free text or the list only.</summary>
    [TypeConverter(typeof(DescriptionEnumTypeConverterEx))]
    public enum ESCSFillType
    {
        [Description("EEnumerations_FillTypeComboBox")]
        scsComboBox = 0,
        [Description("EEnumerations_FillTypeDropDownList")]
        scsDropDownList = 1
    }

    /// <summary>Page orientation of a cover sheet.</summary>
    [TypeConverter(typeof(DescriptionEnumTypeConverterEx))]
    public enum ESCSOrientation
    {
        [Description("EEnumerations_OrientationPortrait")]
        escsPortrait = 0,
        [Description("EEnumerations_OrientationLandscape")]
        escsLandscape = 1
    }
}
