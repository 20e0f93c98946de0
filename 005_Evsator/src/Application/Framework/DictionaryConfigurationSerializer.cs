using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Create in-memory storage for configuration data.  This is primarily useful for
    /// unit testing and is not thread safe.
    /// </summary>
    public class DictionaryConfigurationSerializer : IConfigurationSerializer
    {
        private readonly Dictionary<String, Object> data = new Dictionary<string,object>();

        /// <summary>
        /// Gets the object associated with the specified name.
        /// </summary>
        /// <typeparam name="T">the type of the object to be retrieved.</typeparam>
        /// <param name="name">the name of the object to retrieve.</param>
        /// <returns>the object from the serializer.</returns>
        public T Get<T>(String name)
        {
            // Missing names yield default(T), null or zero, rather than throwing; a stored value
            // of another type throws InvalidCastException from the cast.
            if (data.ContainsKey(name))
            {
                return (T)data[name];
            }
            return default(T);
        }

        /// <summary>
        /// Sets the value of an object with a name in the serializer.
        /// </summary>
        /// <param name="name">the name to associate the object with.</param>
        /// <param name="element">the object to store in the serializer.</param>
        public void Set(String name, Object element)
        {
            // Indexer assignment replaces an existing value instead of throwing on a duplicate
            // name.
            data[name] = element;
        }

        /// <summary>
        /// Gets a list of all the names currently stored in the serializer. If the serializer is not
        /// empty, this method must return a non-empty array.
        /// </summary>
        public String[] Names
        {
            get
            {
                return new List<String>(data.Keys).ToArray();
            }
        }

        /// <summary>
        /// Deletes an object with the specified name from the serializer.
        /// </summary>
        /// <param name="name">the name of the object to remove.</param>
        public void Remove(String name)
        {
            data.Remove(name);
        }

        /// <summary>
        /// Clears all objects from the serializer.
        /// </summary>
        public void Clear()
        {
            // Names returns a copy of the keys, so removing inside the loop does not invalidate
            // the enumeration.
            foreach (String name in this.Names)
            {
                this.Remove(name);
            }
        }
    }
}
