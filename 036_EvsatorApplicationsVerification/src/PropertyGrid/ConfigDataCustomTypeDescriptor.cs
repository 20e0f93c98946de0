/*
 * Presents an IConfigData to a property grid as if each of its keys were a property of one object.
 * The grid asks this ICustomTypeDescriptor for its properties, and GetProperties returns one
 * ConfigDataPropertyDescriptor per configuration key. GetPropertyOwner hands back the stored
 * configuration as the object those descriptors act on. Attributes, class name, converter, editor
 * and events fall back to the standard TypeDescriptor lookups on this instance.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using Evsator.Application.Framework.Config;

namespace Evsator.Applications.Verification.PropertyGrid
{
    public class ConfigDataCustomTypeDescriptor : ICustomTypeDescriptor
    {
        /// <summary>
        /// The configuration data to serve as model for the configuration presentation.
        /// </summary>
        public IConfigData Configuration
        {
            get { return configuration; }
            // The setter stores a new ConfigData built from the assigned value, not the value
            // itself, so the descriptors and the grid work on that ConfigData.
            set { configuration = new ConfigData(value); }
        }

        private IConfigData configuration;

        /// <summary>
        /// Default construtor.
        /// </summary>
        public ConfigDataCustomTypeDescriptor()
        {}

        /// <summary>
        /// Convenience constructor.
        /// </summary>
        /// <param name="theConfiguration">The model for the configuration presentation.</param>
        public ConfigDataCustomTypeDescriptor(IConfigData theConfiguration)
        {
            Configuration = theConfiguration;
        }

        public AttributeCollection GetAttributes()
        {
            // Passing true makes TypeDescriptor skip this custom descriptor, which would otherwise
            // call straight back into these methods.
            return TypeDescriptor.GetAttributes(this, true);
        }

        public string GetClassName()
        {
            return TypeDescriptor.GetClassName(this, true);
        }

        public string GetComponentName()
        {
            return TypeDescriptor.GetComponentName(this, true);
        }

        public TypeConverter GetConverter()
        {
            return TypeDescriptor.GetConverter(this, true);
        }

        public EventDescriptor GetDefaultEvent()
        {
            return TypeDescriptor.GetDefaultEvent(this, true);
        }

        public PropertyDescriptor GetDefaultProperty()
        {
            // Returning null means there is no default property, so the grid preselects no row.
            return null;
        }

        public object GetEditor(Type editorBaseType)
        {
            return TypeDescriptor.GetEditor(this, editorBaseType, true);
        }

        public EventDescriptorCollection GetEvents(Attribute[] attributes)
        {
            return TypeDescriptor.GetEvents(this, attributes, true);
        }

        public EventDescriptorCollection GetEvents()
        {
            return TypeDescriptor.GetEvents(this, true);
        }

        public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            // The attributes filter is not applied, so every key yields a descriptor. A null or
            // empty configuration gives an empty collection rather than null.
            var properties = new List<PropertyDescriptor>();

            // if we have configuration and it not empty
            // we have to have some attributes
            if (Configuration != null
                && Configuration.Count > 0)
            {
                foreach (String key in Configuration.Keys)
                {
                    // create the property entry
                    var theProperty = new ConfigDataPropertyDescriptor(Configuration, key);

                    // add it into the list of properties
                    properties.Add(theProperty);
                }
            }

            // done
            return new PropertyDescriptorCollection(properties.ToArray());
        }

        public PropertyDescriptorCollection GetProperties()
        {
            return GetProperties(new Attribute[0]);
        }

        public object GetPropertyOwner(PropertyDescriptor pd)
        {
            // Whatever pd is, the owner is the stored configuration, so edits go to it and not to
            // this descriptor object.
            return Configuration;
        }
    }
}
