using System;
using System.Collections.Generic;
using System.Linq;

namespace Evsator.Application.Framework.Source
{
  /// <summary>
  /// The names of the parity types.
  /// </summary>
  /// <remarks>
  /// As new parties types are added, they should be added to the names dictionary and the GUID added to the version file in the settings directory.
  /// </remarks>
  public static class ReaderParityNames
  {
    /// <summary>
    /// The names of the parity types indexed by their values.
    /// </summary>
    public static readonly IList<string> Names = (new List<string> { "None", "Odd", "Even" }).AsReadOnly();

    /// <summary>
    /// Returns the index of the parity type for a given name. 
    /// </summary>
    /// <param name="parseName">The name of the parity type.</param>
    /// <returns>The index of the parity type.</returns>
    /// <exception cref="System.FormatException">A FormatException occurs if the name is not found.</exception>
    public static int NameParse(string parseName)
    {
      for (int i = 0; i < ReaderParityNames.Names.Count; ++i) {
        if (String.Equals(ReaderParityNames.Names[i], parseName, StringComparison.OrdinalIgnoreCase))
          return i;
      }
      throw new FormatException("Unknown name " + parseName);
    }

    /// <summary>
    /// Returns the index of the parity type for a given name. 
    /// </summary>
    /// <param name="parseName">The name of the parity type.</param>
    /// <param name="parseDefaultValue">The default value to be used if the name is not found.</param>
    /// <returns>The index of the parity type.</returns>
    public static int NameParse(string parseName, int parseDefaultValue)
    {
      int parseValue;
      return TryNameParse(parseName, out parseValue) ? parseValue : parseDefaultValue;
    }

    /// <summary>
    /// Returns the name of the parity type for a provided index value or an empty string, if none exists.
    /// </summary>
    /// <param name="value">The index of the parity type.</param>
    /// <returns>The name of the matching parity type or an empty string if the parity type is not found.</returns>
    public static string ToName(int value)
    {
      return value < 0 || value >= ReaderParityNames.Names.Count ? string.Empty : ReaderParityNames.Names[value];
    }
      
    /// <summary>
    /// Returns the index of the parity type for a provided name or -1.
    /// </summary>
    /// <param name="parseName">The name of the parity type.</param>
    /// <param name="parseValue">The index of the parity type.</param>
    /// <returns>True if a match is found.</returns>
    public static bool TryNameParse(string parseName, out int parseValue)
    {
      parseValue = -1;
      for (int i = 0; i < ReaderParityNames.Names.Count && parseValue < 0; ++i) {
        if (String.Equals(ReaderParityNames.Names[i], parseName, StringComparison.OrdinalIgnoreCase))
          parseValue = i;
      }
      return (parseValue >= 0 && parseValue < ReaderParityNames.Names.Count);
    }
  }
}
