using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace Evsator.Application.Framework.Config {
    public class ConfigMetaDataDBProviders {
        /// <summary>
        /// Provides a list of valid database-provider-name/database-provider-invariant-name
        /// assuming the host OS has the provider installed and active.
        /// </summary>
        public static IList<IConfigMetaDataElementSelection> SelectionList {
            get {

                var dataSources = new List<IConfigMetaDataElementSelection>();
                // Reads column 0 as the display name and column 2 as the invariant name from the
                // framework's factory table, which lists only the providers registered on this
                // machine.
                foreach (DataRow dataRow in DbProviderFactories.GetFactoryClasses().Rows) {
                    String friendlyName = Convert.ToString(dataRow[0]);
                    var value = dataRow[2];
                    dataSources.Add(new ConfigMetaDataElementSelection(friendlyName, value));
                }
                return dataSources.AsReadOnly();
            }
        }

        /// <summary>
        /// Provides the display name given the factory's invariant name.
        /// </summary>
        public static String GetDBProviderDisplayName(String providerName) {
            // The selection list is rebuilt on every lookup. An unknown invariant name is returned
            // unchanged as its own display name.
            foreach (var item in SelectionList) {
                if (Object.Equals(item.Value, providerName)) {
                    return item.Name;
                }
            }
            return providerName;
        }
    }
}
