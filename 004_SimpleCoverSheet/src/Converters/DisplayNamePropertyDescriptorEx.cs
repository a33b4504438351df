/*
 * Wraps an existing PropertyDescriptor in the inherited DisplayNamePropertyDescriptor and
 * overrides its ResourceManager property so that the base gets Localizer.ResourceManager.
 */
namespace SimpleCoverSheet.Converters
{
  using System.ComponentModel;
  using System.Resources;

  using SimpleCoversheet.Controls.PropertyDescriptors;

  using SimpleCoverSheet.Localization;

  public class DisplayNamePropertyDescriptorEx :DisplayNamePropertyDescriptor
  {
    public DisplayNamePropertyDescriptorEx(PropertyDescriptor pd) : base(pd)
    {
    }
    
    protected override ResourceManager ResourceManager
    {
      get { return Localizer.ResourceManager; }
    }
  }
}
