using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// A settings class for saving key/value pairs
    /// </summary>
    public class Settings
    {
        /// <summary>
        /// Values are shared per file name across all instances, so instances built for the same
        /// path read and overwrite one another's values.
        /// </summary>
        private static readonly Dictionary<string, Dictionary<string, object>> _fileValuesMap =
            new Dictionary<string, Dictionary<string, object>>();
        private static readonly Object _defaultLock = new Object();
        private static Settings _default;

        protected readonly string _filename;

        private Dictionary<string, object> _values
        {
            get
            {
                // The constructor always adds this file's entry, so the lookup cannot miss for a
                // constructed instance.
                return _fileValuesMap[_filename];
            }
        }

        /// <summary>
        /// Returns a single instance of the Settings object
        /// </summary>
        public static Settings Default
        {
            get
            {
                lock (_defaultLock)
                {
                    // Created lazily on first use, under the lock, so only one Default instance is
                    // ever made.
                    return _default ?? (_default = new Settings(DefaultFile));
                }
            }
        }

        /// <summary>
        /// Gets the default settings file based on where our app is.  This is used for the Default settings
        /// instance.
        /// </summary>
        public static string DefaultFile
        {
            get
            {
                return Path.Combine(Path.Combine(Directories.AppDir, "config"), "settings.conf");
            }
        }

        /// <summary>
        /// Creates a new instance of the Settings object referencing the specific file.  There should be only
        /// one instance for a given file, although this is not enforced.
        /// </summary>
        public Settings(string filename)
        {
            // The file name is used as a dictionary key and a lock object, so it must not be null.
            _filename = filename;
            if (!_fileValuesMap.ContainsKey(_filename))
            {
                // Keys are matched case-insensitively using the invariant culture, so "Port" and
                // "PORT" are the same setting.
                _fileValuesMap[_filename] = new Dictionary<string, object>(StringComparer.InvariantCultureIgnoreCase);
            }
            // Values already in memory for this file are replaced only if the file exists.
            LoadFromFile();
        }

        public object this[string key]
        {
            get
            {
                lock (_filename)
                {
                    object obj;
                    if (_values.TryGetValue(key, out obj))
                    {
                        return obj;
                    }
                    // A missing key yields "" rather than null. GetString and GetBool look up the
                    // stored values directly so their defaultValue applies, while GetInt,
                    // GetDateTime and GetEnum fail to parse "" and fall back to their default.
                    return string.Empty;
                }
            }
            set
            {
                lock (_filename)
                {
                    object obj;
                    if (!_values.TryGetValue(key, out obj) ||
                        obj != value)
                    {
                        _values[key] = value;
                        // Every change rewrites the whole file at once.
                        Save();
                    }
                }

            }

        }

        /// <summary>
        /// Returns the string value related to the key
        /// </summary>
        /// <param name="key">The key</param>
        public string GetString(string key)
        {
            return GetString(key, "");
        }

        /// <summary>
        /// Returns the string value related to the key
        /// </summary>
        /// <param name="key">The key</param>
        /// <param name="defaultValue">The default value to return if the key is not found</param>
        public string GetString(string key, string defaultValue)
        {
            object o;
            lock (_filename) { _values.TryGetValue(key, out o); }
            if (o == null)
                return defaultValue;
            return o.ToString();
        }

        /// <summary>
        /// Returns the bool value related to the key
        /// </summary>
        /// <param name="key">The key</param>        
        public bool GetBool(string key)
        {
            return GetBool(key, false);
        }

        /// <summary>
        /// Returns the bool value related to the key
        /// </summary>
        /// <param name="key">The key</param>
        /// <param name="defaultValue">The default value to return if the key is not found</param>
        public bool GetBool(string key, bool defaultValue)
        {
            object o;
            lock (_filename) { _values.TryGetValue(key, out o); }
            if (o != null)
            {
                string strVal = o.ToString().ToLower();
                // Only "true" or "yes", in any case, mean true; any other stored text is false.
                return (strVal == "true" || strVal == "yes");
            }
            return defaultValue;
        }

        /// <summary>
        /// Returns the enum value related to the key
        /// </summary>
        /// <param name="type">The type of enum to return</param>
        /// <param name="key">The key</param>        
        public E GetEnum<E>(Type type, string key) where E : struct
        {
            return GetEnum(type, key, default(E));
        }

        /// <summary>
        /// Returns the enum value related to the key
        /// </summary>
        /// <param name="type">The type of enum to return</param>
        /// <param name="key">The key</param>
        /// <param name="defaultValue">The default value to return if the key is not found</param>
        public E GetEnum<E>(Type type, string key, E defaultValue) where E : struct
        {
            E result;
            string val = GetString(key, string.Empty);
            // Enum names are matched case-sensitively. Numeric text also parses, even when it is
            // not a defined member.
            if (Enum.TryParse(val, out result))
            {
                return result;
            }
            return defaultValue;
        }

        /// <summary>
        /// Returns the integer value related to the key
        /// </summary>
        /// <param name="key">The key</param>        
        public int GetInt(string key)
        {
            return GetInt(key, 0);
        }

        /// <summary>
        /// Returns the integer value related to the key
        /// </summary>
        /// <param name="key">The key</param>
        /// <param name="defaultValue">The default value to return if the key is not found</param>
        public int GetInt(string key, int defaultValue)
        {
            object o = this[key];
            if (o != null)
            {
                int n;
                if (int.TryParse(o.ToString(), out n))
                {
                    return n;
                }

            }
            return defaultValue;
        }

        public DateTime GetDateTime(string key)
        {
            // A missing or unparsable date yields DateTime.MaxValue.
            return GetDateTime(key, DateTime.MaxValue);
        }

        public DateTime GetDateTime(string key, DateTime defaultValue)
        {
            object obj = this[key];
            if (obj != null)
            {
                DateTime dt;
                // Parsing uses the current culture, so the same file can read differently on
                // machines with other regional settings.
                if (DateTime.TryParse(obj.ToString(), out dt))
                {
                    return dt;
                }
            }
            return defaultValue;
        }

        /// <summary>
        /// Reloads the settings from the file (if there is a file)
        /// </summary>
        public void Reload()
        {
            LoadFromFile();
        }

        /// <summary>
        /// Does the work of saving the file
        /// </summary>
        protected virtual void Save()
        {
            lock (_filename)
            {
                string dir = Path.GetDirectoryName(_filename);
                if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir))
                {
                    Directory.CreateDirectory(dir);
                }
                var work = new ResilientIO.IOWork(() =>
                {
                    // FileMode.Create truncates any existing file. Each entry is written as one
                    // "key=value" line using ToString, so non-string values come back as strings
                    // after a reload.
                    using (var fs = new FileStream(_filename, FileMode.Create))
                    {
                        using (var sw = new StreamWriter(fs))
                        {
                            // Keys are copied to a list before the loop, so the enumeration works
                            // on a snapshot.
                            foreach (string key in _values.Keys.ToList())
                            {
                                sw.WriteLine(key + "=" + _values[key]);
                            }
                        }
                    }
                    return null;
                });
                ResilientIO.PerformWork(work);
            }
        }

        /// <summary>
        /// Does the work loading from a file
        /// </summary>
        protected virtual void LoadFromFile()
        {
            lock (_filename)
            {
                if (string.IsNullOrEmpty(_filename) || !File.Exists(_filename))
                {
                    return;
                }
                // The clear happens only once the file is known to exist, so a missing file leaves
                // the in-memory values untouched.
                _values.Clear();
                using (var fs = File.OpenText(_filename))
                {
                    string line;
                    while ((line = fs.ReadLine()) != null)
                    {
                        // Each line is split at its first '='; lines without '=' are ignored. For
                        // example, "a=b=c" gives key "a" and value "b=c". Keys are not trimmed, so
                        // "a = b" gives key "a " and value " b".
                        int j = line.IndexOf('=');
                        if (j >= 0)
                        {
                            _values[line.Substring(0, j)] = line.Substring(j + 1);
                        }
                    }
                }
            }
        }
    }
}
