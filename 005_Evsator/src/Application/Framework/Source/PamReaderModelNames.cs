using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Source
{
  /// <summary>
  /// The names of the PAM reader models.
  /// </summary>
  /// <remarks>
  /// As new PAM reader models are added, they should be added to the names dictionary and the GUID added to the version file in the settings directory. They should also be updated in the HardwareStateUpdater in Web Client Framework.
  /// </remarks>
  public static class PamReaderModelNames
  {
    public static Dictionary<PamReaderModel, String> Names = new Dictionary<PamReaderModel, String>
    { { PamReaderModel.HIDpivCLASSBioReader, "HID pivCLASS Bio Reader" }, 
      { PamReaderModel.HIDpivCLASSCakReader, "HID pivCLASS CAK Reader" }, 
      { PamReaderModel.HIDpivCLASSPkiPlusPinReader, "HID pivCLASS PKI + PIN Reader" }, 
      { PamReaderModel.ScmPat1241, "SCM PAT 1241" }, 
      { PamReaderModel.VeridtGuardDog, "Veridt GuardDog" }, 
      { PamReaderModel.VeridtMultiMode, "Veridt MultiMode" }, 
      { PamReaderModel.VeridtStealth, "Veridt Stealth" }, 
      { PamReaderModel.VeridtStealthBio, "Veridt Stealth Bio" }, 
      { PamReaderModel.VeridtStealthDual, "Veridt Stealth Dual" }, 
      { PamReaderModel.VeridtStealthDualLite, "Veridt Stealth Dual Lite" }, 
      { PamReaderModel.VeridtStealthLite, "Veridt Stealth Lite" }, 
      { PamReaderModel.IdentivUTrustTSReader, "Identiv uTrust TS Reader" }, 
      { PamReaderModel.IdentivUTrustTSReaderPinToPacs, "Identiv uTrust TS Reader PIN to PACS" } ,
      { PamReaderModel.IdentivUTrustTSReaderContactPin, "Identiv uTrust TS Reader Contact PIN" } 
    };

    /// <summary>
    /// Returns the PAM reader model for a given PAM reader model name. 
    /// </summary>
    /// <param name="pamReaderModelName">The name of the PAM reader model.</param>
    /// <returns>The typed value of the PAM reader model.</returns>
    /// <exception cref="System.FormatException">A FormatException occurs if the PAM reader model name is not found.</exception>
    public static PamReaderModel NameParse(string pamReaderModelName)
    {
      foreach (var pair in Names)
      {
        if (String.Equals(pair.Value, pamReaderModelName, StringComparison.OrdinalIgnoreCase))
        {
          return pair.Key;
        }
      }
      throw new FormatException("Unknown PAM reader model name " + pamReaderModelName);
    }

    /// <summary>
    /// Returns the PAM reader model for a given PAM reader model name. 
    /// </summary>
    /// <param name="pamReaderModelName">The name of the PAM reader model.</param>
    /// <param name="defaultPamReaderModel">The default value to be used if the name is not found.</param>
    /// <returns>The typed value of the PAM reader model.</returns>
    public static PamReaderModel NameParse(string pamReaderModelName, PamReaderModel defaultPamReaderModel)
    {
      PamReaderModel pamReaderModel;
      return TryNameParse(pamReaderModelName, out pamReaderModel)
        ? pamReaderModel
        : defaultPamReaderModel;
    }

    /// <summary>
    /// Returns the name of the PAM reader model for a provided value.
    /// </summary>
    /// <param name="value">The PamReaderModel value.</param>
    /// <returns>The name of the matching PAM reader model or an empty string if the PAM reader model is not found.</returns>
    public static string ToName(PamReaderModel value)
    {
      if (!Names.ContainsKey(value))
      {
        return string.Empty;
      }
      return Names[value];
    }
      
    /// <summary>
    /// Returns the value of the PAM reader model for a name.
    /// </summary>
    /// <param name="pamReaderModelName">The name of the PAM reader model.</param>
    /// <param name="pamReaderModel">PamReaderModel value</param>
    /// <returns>True if a match is found.</returns>
    public static bool TryNameParse(string pamReaderModelName, out PamReaderModel pamReaderModel)
    {
      foreach (var pair in Names)
      {
        if (String.Equals(pair.Value, pamReaderModelName, StringComparison.OrdinalIgnoreCase))
        {
          pamReaderModel = pair.Key;
          return true;
        }
      }
      pamReaderModel = PamReaderModel.HIDpivCLASSPkiPlusPinReader;
      return false;
    }
  }
}
