using System.Drawing;

namespace SimpleCoversheet.Controls
{
    /// <summary>A component that carries its own name (kept when it is sited or saved).</summary>
    public interface INameableComponent
    {
        string Name { get; }
    }

    /// <summary>
    /// An object whose sizes are given in a measure unit; the controls on it convert their
    /// pixel bounds with these values.
    /// </summary>
    public interface IMeasureUnitsDependant
    {
        GraphicsUnit MeasureUnits { get; }
        float DpiX { get; }
        float DpiY { get; }
    }
}
