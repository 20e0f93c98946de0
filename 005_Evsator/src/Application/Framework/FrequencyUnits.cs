using System.Reflection;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// The names are kept in clear, presumably for serialization.
    /// </summary>
    [Obfuscation]
    public enum FrequencyUnits
    {
        Seconds,
        Minutes
    }
}
