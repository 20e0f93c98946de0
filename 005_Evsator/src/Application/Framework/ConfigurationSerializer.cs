using System;
using System.Collections.Generic;
using System.Linq;
using Evsator.SecureStorage;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Raised before a named object is written, with the value about to be stored.
    /// </summary>
    public delegate void SettingConfigurationHandler(string name, object newValue);

    /// <summary>
    /// Stores named objects, serialized, in a secure container file opened with the given key file.
    /// The container is opened for each call and closed again, so other processes can use the file
    /// in between. Objects read are cached until ClearCache.
    /// </summary>
    public class ConfigurationSerializer : IConfigurationSerializer
    {
        private readonly string _path;
        private readonly string _keyFile;
        private readonly Serializer _serializer = new Serializer();
        private readonly Dictionary<string, object> _cache = new Dictionary<string, object>(StringComparer.CurrentCultureIgnoreCase);
        private readonly object _lock = new object();

        public event SettingConfigurationHandler SettingConfiguration;

        public ConfigurationSerializer(string path, string keyFile)
        {
            _path = path;
            _keyFile = keyFile;
        }

        public T Get<T>(string name)
        {
            lock (_lock)
            {
                object value;
                if (!_cache.TryGetValue(name, out value))
                {
                    value = GetNoCache(name);
                    _cache[name] = value;
                }
                return value is T ? (T)value : default(T);
            }
        }

        /// <summary>
        /// Reads the object from the file, bypassing the cache; null when it isn't stored.
        /// </summary>
        public object GetNoCache(string name)
        {
            lock (_lock)
            {
                using (var container = ObjectContainer.Open(_path, _keyFile))
                {
                    var bytes = container.RetrieveBinaryObject(name);
                    return bytes == null ? null : _serializer.Deserialize<object>(bytes);
                }
            }
        }

        public void Set(string name, object element)
        {
            lock (_lock)
            {
                if (SettingConfiguration != null)
                    SettingConfiguration(name, element);
                using (var container = ObjectContainer.Open(_path, _keyFile))
                {
                    if (!container.StoreObject(name, _serializer.Serialize(element), true))
                        throw new ApplicationException("Could not store " + name);
                }
                _cache[name] = element;
            }
        }

        public string[] Names
        {
            get
            {
                lock (_lock)
                {
                    using (var container = ObjectContainer.Open(_path, _keyFile))
                    {
                        return container.GetContainerDirectory().Keys.ToArray();
                    }
                }
            }
        }

        public void Remove(string name)
        {
            lock (_lock)
            {
                using (var container = ObjectContainer.Open(_path, _keyFile))
                {
                    container.RemoveObject(name, PredicateOperation.Equal);
                }
                _cache.Remove(name);
            }
        }

        public void Clear()
        {
            foreach (var name in Names)
                Remove(name);
        }

        public void ClearCache()
        {
            lock (_lock)
            {
                _cache.Clear();
            }
        }
    }
}
