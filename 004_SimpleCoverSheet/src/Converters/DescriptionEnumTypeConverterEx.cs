/*
 * Overrides the ResourceManager property so that the inherited DescriptionEnumTypeConverter gets
 * Localizer.ResourceManager; the constructor only passes the type on to the base.
 */
namespace SimpleCoverSheet.Converters
{
  using System.Resources;

  using SimpleCoversheet.Controls.TypeConverters;

  using SimpleCoverSheet.Localization;

  public class DescriptionEnumTypeConverterEx : DescriptionEnumTypeConverter
  {
    public DescriptionEnumTypeConverterEx(System.Type type) : base(type)
    {
    }
    protected override ResourceManager ResourceManager
    {
      get { return Localizer.ResourceManager; }
    }
  }

}
