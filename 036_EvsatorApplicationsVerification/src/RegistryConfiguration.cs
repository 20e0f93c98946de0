/*
 * Reads string settings from a per-user registry key, Software under the current user, then
 * company, then title, then Configuration. The static constructor creates that key chain before
 * first use, so the ConfigKey lookup in GetValue normally finds it.
 */
using Microsoft.Win32;

using Evsator.Application.Framework;

namespace Evsator.Applications.Verification {
  public static class RegistryConfiguration {
    static RegistryConfiguration() {
      using (RegistryKey baseKey = Registry.CurrentUser.CreateSubKey("Software")) {
        using (RegistryKey companyKey = baseKey.CreateSubKey(AppFramework.ApplicationCompany)) {
          using (RegistryKey productKey = companyKey.CreateSubKey(AppFramework.ApplicationTitle)) {
            using (RegistryKey configurationKey = productKey.CreateSubKey("Configuration")) {
            }
          }
        }
      }
    }

    public static string GetValue(string keyStr, string defaultValue) {
      try {
        using (RegistryKey configKey = ConfigKey) {
          // A missing key, a non-string value or any registry failure all end in defaultValue.
          return (configKey.GetValue(keyStr, defaultValue) as string) ?? defaultValue;
        }
      }
      catch {
        return defaultValue;
      }
    }

    private static RegistryKey ConfigKey {
      get {
        return Registry.CurrentUser.OpenSubKey("Software").OpenSubKey(AppFramework.ApplicationCompany).OpenSubKey(AppFramework.ApplicationTitle).OpenSubKey("Configuration", true);
      }
    }
  }
}
