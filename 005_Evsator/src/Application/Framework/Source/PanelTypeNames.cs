using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Source
{
  /// <summary>
  /// The names of the PAM types.
  /// </summary>
  public class PanelTypeNames
  {
    /// <summary>
    /// The names of the PAM types indexed by their values.
    /// </summary>
    /// <remarks>
    /// As new PAM types are added, they should be added to the names dictionary and the GUID added to the version file in the settings directory.
    /// </remarks>
    public static Dictionary<PanelType, string> Names = new Dictionary<PanelType, string> {
       {PanelType.EmbeddedAuthentication, "pivCLASS Embedded Authentication"},
       {PanelType.PAMv4, "pivCLASS Authentication Module 4.x"}, 
       {PanelType.PAMv5, "pivCLASS Authentication Module 5.x"}
    };

    /// <summary>
    /// Returns the PAM type for a given name. 
    /// </summary>
    /// <param name="parseName">The name of the PAM type.</param>
    /// <returns>The typed value of the  PAM type.</returns>
    /// <exception cref="System.FormatException">A FormatException occurs if the name is not found.</exception>
    public static PanelType NameParse(string parseName)
    {
      foreach (var pair in Names)
        if (String.Equals(pair.Value, parseName, StringComparison.OrdinalIgnoreCase))
          return pair.Key;

      throw new FormatException("Unknown name " + parseName);
    }

    /// <summary>
    /// Returns the PAM type for a given name. 
    /// </summary>
    /// <param name="parseName">The name of the PAM type.</param>
    /// <param name="parseDefaultValue">The default value to be used if the name is not found.</param>
    /// <returns>The typed value of the PAM type.</returns>
    public static PanelType NameParse(string parseName, PanelType parseDefaultValue)
    {
      PanelType parseValue;
      return TryNameParse(parseName, out parseValue) ? parseValue : parseDefaultValue;
    }

    /// <summary>
    /// Returns the name of the PAM type for a provided value.
    /// </summary>
    /// <param name="value">The PanelType value.</param>
    /// <returns>The name of the matching PAM type or an empty string if the PAM type is not found.</returns>
    public static string ToName(PanelType value)
    {
      return Names.ContainsKey(value) ? Names[value] : string.Empty;
    }
      
    /// <summary>
    /// Returns the value of the PAM type for a name.
    /// </summary>
    /// <param name="parseName">The name of the PAM type.</param>
    /// <param name="parseValue">The PanelType value.</param>
    /// <returns>True if a match is found.</returns>
    public static bool TryNameParse(string parseName, out PanelType parseValue)
    {
      foreach (var pair in Names)
        if (String.Equals(pair.Value, parseName, StringComparison.OrdinalIgnoreCase)) {
          parseValue = pair.Key;
          return true;
        }

      parseValue = PanelType.EmbeddedAuthentication;
      return false;
    }
  }
}
