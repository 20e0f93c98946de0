/*
 * Writes a registry value only when the stored value differs from the requested one, so repeating
 * a call with the same input writes nothing. The subkey is opened or created first, the comparison
 * depends on the value kind, and multi-string values are merged rather than replaced.
 */
using System;
using Microsoft.Win32;
using System.Collections.Generic;
using System.Linq;

namespace TorriBex.Utility
{
    public class RegistryUtil
    {
        #region reg edit

        /// <summary>
        /// Sets or updates the registry entry when its current value differs from the given one.
        /// </summary>
        public static void CheckUpdateRegistryEntry(RegistryKey baseKey, string path,
            string valueName, RegistryValueKind valueKind, object value)
        {
            // Opens the subkey if it exists and creates it otherwise, with write access either
            // way; a null result leads to the exception at the end.
            RegistryKey key = baseKey.CreateSubKey(path);
            if (key != null)
            {
                switch (valueKind)
                {
                    case RegistryValueKind.Binary:
                        {
                            byte[] oldValue = (byte[])key.GetValue(valueName, null);
                            byte[] newValue = (byte[])value;
                            // A missing stored value or a null new value counts as a difference,
                            // so the write goes ahead.
                            if (oldValue == null || newValue == null || !oldValue.SequenceEqual(newValue))
                                key.SetValue(valueName, value, RegistryValueKind.Binary);
                        }
                        break;
                    case RegistryValueKind.DWord:
                        {
                            // A missing value reads as -1, and both sides are unboxed as int, so
                            // value must be a boxed int.
                            if ((int)key.GetValue(valueName, -1) != (int)value)
                                key.SetValue(valueName, value, RegistryValueKind.DWord);
                        }
                        break;
                    case RegistryValueKind.MultiString:
                        {
                            // Merges instead of replacing: empty stored entries are dropped, new
                            // entries not yet present are appended, and nothing is removed.
                            // Example: stored {"a", ""} and value {"b", "a"} write {"a", "b"}. The
                            // value is rewritten after each appended entry.
                            IEnumerable<string> old = (string[])key.GetValue(valueName, new string[] { string.Empty });
                            var curr = new List<string>();
                            foreach (string str in old)
                            {
                                if (!string.IsNullOrEmpty(str))
                                    curr.Add(str);
                            }
                            string[] toAdd;
                            try
                            {
                                // A value that is not a string array falls into the catch and adds
                                // nothing.
                                toAdd = (string[])value;
                            }
                            catch
                            {
                                toAdd = new string[0];
                            }
                            foreach (string str in toAdd)
                            {
                                if (!curr.Contains(str))
                                {
                                    curr.Add(str);
                                    key.SetValue(valueName, curr.ToArray());
                                }
                            }
                        }
                        break;
                    case RegistryValueKind.String:
                    case RegistryValueKind.ExpandString:
                        {
                            // A missing value reads as -1 and so compares as the text "-1"; the
                            // comparison is ordinal and case-sensitive.
                            string strValue = key.GetValue(valueName, -1).ToString();

                            if (strValue != (value.ToString()))
                            {
                                key.SetValue(valueName, value, valueKind);
                            }
                        }
                        break;
                    default:
                        throw new InvalidOperationException("Unsupported RegistryValueKind: " + value);
                }
            }
            else
            {
                throw new InvalidOperationException("Registry key not found.");
            }
        }
        #endregion
    }
}
