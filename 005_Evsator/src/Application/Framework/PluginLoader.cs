/*
 * Loads plug-ins by assembly path and caches each result, so a repeated path returns the same
 * object instead of loading again. Load and Dispose share one lock.
 */
using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework
{
    public class PluginLoader : IPluginLoader, IDisposable
    {
        private readonly Dictionary<string, object> _plugins = new Dictionary<string, object>();
        private readonly object syncRoot = new object();
        private bool disposed = false;

        public PluginLoader()
        {
        }

        public T Load<T>(string assemblyPath)
        {
            lock (syncRoot)
            {
                if (_plugins.ContainsKey(assemblyPath))
                {
                    // The cached object is cast to the requested type, so asking for one path
                    // under two unrelated types throws InvalidCastException.
                    return (T) _plugins[assemblyPath];
                }
                T plugin = DynamicLoader.Load<T>(assemblyPath);
                // The result is cached even when it is null, so a failed path is never retried.
                _plugins.Add(assemblyPath, plugin);
                return plugin;
            }
        }

        /// <summary>
        /// Disposes each cached plug-in that implements IDisposable. The disposed flag makes any
        /// call after the first do nothing.
        /// </summary>
        public void Dispose()
        {
            lock (syncRoot)
            {
                if (disposed)
                {
                    return;
                }
                foreach (object plugin in _plugins.Values)
                {
                    IDisposable disposable = plugin as IDisposable;
                    if (disposable != null)
                    {
                        disposable.Dispose();
                    }
                }
                disposed = true;
            }
        }
    }
}
