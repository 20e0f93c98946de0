using System.Reflection;

namespace Evsator.Application.Framework
{
    /// <summary>  The option for a select user field. 
    /// </summary>
    [Obfuscation]
    public class UserFieldOption : IUserFieldOption
    {
        private string _value;
        private string _description;

        /// <summary>
        /// Value and Description stay null until they are set.
        /// </summary>
        public UserFieldOption()
        { }

        /// <summary>  Create a new user field option.
        /// </summary>
        /// <param name="value">The value stored in the field</param>
        /// <param name="description">The description text for the option</param>
        public UserFieldOption(string value, string description)
        {
            _value = value;
            _description = description;
        }

        /// <summary>  Returns the value of the field.
        /// </summary>
        public string Value
        {
            get
            {
                return _value;
            }
            set
            {
                _value = value;
            }
        }

        /// <summary>  Returns the description of the value.
        /// </summary>
        public string Description
        {
            get
            {
                return _description;
            }
            set
            {
                _description = value;
            }
        }

        /// <summary>  Get a displayable version of the field option.
        /// </summary>
        /// <returns>The description (to display in select controls)</returns>
        public override string ToString()
        {
            // Select controls display Description; when it is null, ToString returns null.
            return _description;
        }
    }
}
