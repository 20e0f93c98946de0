using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Source
{
  /// <summary>
  /// The names of the authentication types.
  /// </summary>
  public static class AuthenticationTypeNames
  {
    /// <summary>
    /// The names of the authentication types indexed by their values.
    /// </summary>
    /// <remarks>
    /// As new authentication types are added, they should be added to the names dictionary and the GUID added to the version file in the settings directory.
    /// </remarks>
    public static Dictionary<AuthenticationType, string> Names = new Dictionary<AuthenticationType, string> {
       { AuthenticationType.AssuranceProfile, "Assurance Profile" }, 
       { AuthenticationType.AssuranceProfileWithCardPassthrough, "Assurance Profile + Card Passthrough" }, 
       { AuthenticationType.CardPassthroughOnly, "Card Passthrough" }
    };

    /// <summary>
    /// Returns the authentication type for a given name. 
    /// </summary>
    /// <param name="parseName">The name of the authentication type.</param>
    /// <returns>The typed value of the authentication type.</returns>
    /// <exception cref="System.FormatException">A FormatException occurs if the name is not found.</exception>
    public static AuthenticationType NameParse(string parseName)
    {
      foreach (var pair in Names)
        if (String.Equals(pair.Value, parseName, StringComparison.OrdinalIgnoreCase))
          return pair.Key;
      
      throw new FormatException("Unknown name " + parseName);
    }

    /// <summary>
    /// Returns the authentication type for a given name. 
    /// </summary>
    /// <param name="parseName">The name of the authentication type.</param>
    /// <param name="parseDefaultValue">The default value to be used if the name is not found.</param>
    /// <returns>The typed value of the authentication type.</returns>
    public static AuthenticationType NameParse(string parseName, AuthenticationType parseDefaultValue)
    {
      AuthenticationType parseValue;
      return TryNameParse(parseName, out parseValue) ? parseValue : parseDefaultValue;
    }

    /// <summary>
    /// Returns the name of the authentication type for a provided value.
    /// </summary>
    /// <param name="value">The AuthenticationType value.</param>
    /// <returns>The name of the matching authentication type or an empty string if the authentication mode is not found.</returns>
    public static string ToName(AuthenticationType value)
    {
      return Names.ContainsKey(value) ? Names[value] : string.Empty;
    }
      
    /// <summary>
    /// Returns the value of the authentication type for a name.
    /// </summary>
    /// <param name="parseName">The name of the authentication type.</param>
    /// <param name="parseValue">The AuthenticationType value.</param>
    /// <returns>True if a match is found.</returns>
    public static bool TryNameParse(string parseName, out AuthenticationType parseValue)
    {
      foreach (var pair in Names)
        if (String.Equals(pair.Value, parseName, StringComparison.OrdinalIgnoreCase)) {
          parseValue = pair.Key;
          return true;
        }

      parseValue = AuthenticationType.AssuranceProfile;
      return false;
    }
  }
}
