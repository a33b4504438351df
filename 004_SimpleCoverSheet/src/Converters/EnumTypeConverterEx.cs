/*
 * Overrides the ResourceManager property so that the inherited EnumTypeConverter gets
 * Localizer.ResourceManager; the constructor only passes the type on to the base.
 */
namespace SimpleCoverSheet.Converters
{
  using System.Resources;

  using SimpleCoversheet.Controls.TypeConverters;

  using SimpleCoverSheet.Localization;

  public class EnumTypeConverterEx : EnumTypeConverter
  {
    public EnumTypeConverterEx(System.Type type) : base(type)
    {
    }

    protected override ResourceManager ResourceManager
    {
      get { return Localizer.ResourceManager; }
    }
  }
}
