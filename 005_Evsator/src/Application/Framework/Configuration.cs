using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Decorates another IConfigurationSerializer by prepending a fixed prefix to every
    /// name that is read or written.  This is not thread safe.
    /// </summary>
    public class ConfigurationSerializerWrapper : IConfigurationSerializer
    {
        private readonly String prefix;
        private readonly IConfigurationSerializer internalSerializer;

        /// <summary>
        /// Create a new wrapper with a fixed prefix that decorates an existing instance of
        /// IConfigurationSerializer.
        /// </summary>
        /// <param name="prefix">the string that will be prepended to all names.</param>
        /// <param name="internalSerializer">the instance of IConfigurationSerializer to decorate.</param>
        public ConfigurationSerializerWrapper(String prefix, IConfigurationSerializer internalSerializer)
        {
            this.prefix = prefix;
            this.internalSerializer = internalSerializer;
        }

        /// <summary>
        /// Gets the object associated with the specified name.
        /// </summary>
        /// <typeparam name="T">the type of the object to be retrieved.</typeparam>
        /// <param name="name">the name of the object to retrieve.</param>
        /// <returns>the object from the serializer.</returns>
        public T Get<T>(String name)
        {
            // The prefix is joined directly with no separator, so a prefix "dev" and name "1"
            // stores under "dev1", the same key as prefix "dev1" with an empty name.
            return internalSerializer.Get<T>(prefix + name);
        }

        /// <summary>
        /// Sets the value of an object with a name in the serializer.
        /// </summary>
        /// <param name="name">the name to associate the object with.</param>
        /// <param name="element">the object to store in the serializer.</param>
        public void Set(String name, Object element)
        {
            internalSerializer.Set(prefix + name, element);
        }

        /// <summary>
        /// Gets a list of all the names currently stored in the serializer. If the serializer is not
        /// empty, this method must return a non-empty array.
        /// </summary>
        public String[] Names
        {
            get
            {
                // Only names beginning with the prefix are returned, so other prefixes sharing the
                // inner serializer stay invisible here.
                List<String> foundNames = new List<String>();
                foreach (String name in internalSerializer.Names)
                {
                    if (name.StartsWith(prefix))
                    {
                        // Only the leading prefix is removed, so Get and Remove map the returned
                        // name back to the same stored key.
                        foundNames.Add(name.Substring(prefix.Length));
                    }
                }
                return foundNames.ToArray();
            }
        }

        /// <summary>
        /// Deletes an object with the specified name from the serializer.
        /// </summary>
        /// <param name="name">the name of the object to remove.</param>
        public void Remove(String name)
        {
            internalSerializer.Remove(prefix + name);
        }

        /// <summary>
        /// Clears all objects from the serializer.
        /// </summary>
        public void Clear()
        {
            // Names is copied into an array before the loop, so removing entries does not modify
            // the collection being enumerated; only names under this prefix are removed.
            foreach (String name in this.Names)
            {
                this.Remove(name);
            }
        }
    }

    /// <summary>
    /// A generic class that can be extended to supply configuration data for a capture device. The IConfigurationManager
    /// will use this class to find and initialize defined devices.
    /// </summary>
    public class ConfiguredDevice : IConfiguredDevice
    {
        /// <summary>
        /// Plain data holder with no validation; any field may be null until set.
        /// </summary>
        protected String name;
        protected String description;
        protected String assemblyPath;

        /// <summary>
        /// Gets or sets the name used for this device.
        /// </summary>
        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        /// <summary>
        /// Gets or sets a description of the capture device.
        /// </summary>
        public string Description
        {
            get { return description; }
            set { description = value; }
        }

        /// <summary>
        /// Gets or sets the path to the assembly for the device.
        /// </summary>
        public string AssemblyPath
        {
            get { return assemblyPath; }
            set { assemblyPath = value; }
        }

        /// <summary>
        /// True when the device's assembly file exists; a bare file name is looked up in the
        /// application directory, as DynamicLoader does.
        /// </summary>
        public bool Verify()
        {
            return !String.IsNullOrEmpty(assemblyPath) && System.IO.File.Exists(System.IO.Path.Combine(AppFramework.ApplicationDirectory, assemblyPath));
        }
    }
}
