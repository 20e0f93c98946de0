/*
 * Holds a set of named configuration values whose keys are fixed by a metadata object. A
 * constructor seeds one entry per metadata element with that element's default. After that, Put
 * can only overwrite those keys and never adds new ones. The copy constructor, which Clone uses,
 * rebuilds the key set from the source's metadata and then copies each source value through Put.
 * The metadata is cloned when stored and cloned again on each read of MetaData, so the stored
 * object itself is never handed out.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Evsator.Application.Framework.Config
{
    public class ConfigData : IConfigData, ICloneable
    {
        private readonly IConfigMetaData metaData;
        private readonly Dictionary<string, Object> properties = new Dictionary<string, Object>();

        public ConfigData(IConfigMetaData metaData)
        {
            if (metaData == null)
            {
                throw new ArgumentNullException("metaData");
            }

            this.metaData = (IConfigMetaData)metaData.Clone();

            foreach (IConfigMetaDataElement element in metaData.Elements)
            {
                // Two elements that share a name make Dictionary.Add throw an ArgumentException.
                properties.Add(element.Name, element.DefaultValue);

                // For a required selection element with an empty default, if any selection has a
                // non-empty value, the entry takes the value of Selections[0], the first selection
                // in the list.
                if (element.ValueTypeHint == ConfigMetaDataElementHint.Selection &&
                    !element.Optional && string.IsNullOrEmpty(Convert.ToString(element.DefaultValue)))
                {
                    foreach (IConfigMetaDataElementSelection selection in element.Selections)
                    {
                        if (!string.IsNullOrEmpty(Convert.ToString(selection.Value)))
                        {
                            //If there is no default value and a selection has a value, automatically select the first one.
                            properties[element.Name] = element.Selections[0].Value;
                            break;
                        }
                    }
                }
            }
        }

        public ConfigData(IConfigData configuration)
        {
            if (configuration == null)
            {
                // A null source leaves metaData null and the dictionary empty.
                return;
            }

            this.metaData = (IConfigMetaData)configuration.MetaData.Clone();

            foreach (IConfigMetaDataElement element in metaData.Elements)
            {
                properties.Add(element.Name, element.DefaultValue);
            }

            // Source keys that are not in this metadata are silently dropped by Put.
            foreach (string key in configuration.Keys)
            {
                this.Put(key, configuration.Get(key));
            }
        }

        public object Clone()
        {
            return new ConfigData(this);
        }

        public int Count
        {
            get { return properties.Count; }
        }

        public IEnumerable<string> Keys
        {
            get { return properties.Keys; }
        }

        public IConfigMetaData MetaData
        {
            get { return (IConfigMetaData)metaData.Clone(); }
        }

        public Object Get(String name)
        {
            return Get(name, null);
        }

        public Object Get(String name, Object defaultValue)
        {
            if (!properties.ContainsKey(name))
            {
                return defaultValue;
            }
            else
            {
                return properties[name];
            }
        }

        public T Get<T>(String name)
        {
            return (T)Convert.ChangeType(Get(name), typeof(T));
        }

        public T Get<T>(String name, T defaultValue)
        {
            return (T)Convert.ChangeType(Get(name, defaultValue), typeof(T));
        }

        /// <summary>
        /// Unknown names are ignored without error, so a value stored under a misspelled key is
        /// lost quietly.
        /// </summary>
        public void Put(String name, Object value)
        {
            if (properties.ContainsKey(name))
            {
                properties[name] = value;
            }
        }

        public override string ToString()
        {
            var builder = new StringBuilder();
            foreach (var p in properties)
            {
                // The length check keeps a separator off the first pair, so entries A=1 and B=2
                // render as "A=1, B=2".
                builder.Append(builder.Length == 0 ? "" : ", ").Append(p.Key).Append("=").Append(p.Value);
            }
            return new StringBuilder().
                  Append(typeof(Type).Name).
                  Append(" { ").
                  Append("MetaData=").Append(MetaData).Append(", ").
                  Append("Properties=").Append(builder).Append(" }").ToString();
        }
    }
}
