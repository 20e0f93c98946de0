/*
 * Fixed holders for the user fields and dropdown options that RegistrationManager.GetUserFields
 * builds from the server configuration.
 */
using System;
using System.Collections.Generic;

namespace Evsator.PIVCheckAPI
{
    internal class UserField : IUserField
    {
        private readonly string _id;
        private readonly string _description;
        private readonly UserFieldType _type;
        private readonly List<IUserFieldOption> _options;

        /// <summary>
        /// The options list is stored and returned as the same instance, so changes made through
        /// Options are seen by every holder of this field.
        /// </summary>
        internal UserField(string id, string description, UserFieldType type, List<IUserFieldOption> options)
        {
            _id = id;
            _description = description;
            _type = type;
            _options = options;
        }

        #region IUserField Members

        public string ID
        {
            get { return _id; }
        }

        public string Description
        {
            get { return _description; }
        }

        public UserFieldType Type
        {
            get { return _type; }
        }

        public List<IUserFieldOption> Options
        {
            get { return _options; }
        }

        #endregion
    }

    internal class UserFieldOption : IUserFieldOption
    {
        private readonly string _id;
        private readonly string _description;

        internal UserFieldOption(string id, string description)
        {
            _id = id;
            _description = description;
        }

        #region IUserFieldOption Members

        public string ID
        {
            get { return _id; }
        }

        public string Description
        {
            get { return _description; }
        }

        /// <summary>
        /// Returns only the description: an option with id "7" and description "Lobby" prints
        /// "Lobby".
        /// </summary>
        public override string ToString()
        {
            return _description;
        }
        #endregion
    }
}
