/*
 * A mutable data holder for a configurable user field. Each property reads and writes its
 * protected backing field directly, with no validation. Options exposes a list that callers fill
 * in place.
 */
using System.Collections.Generic;
using System.Reflection;

namespace Evsator.Application.Framework
{
    /// <summary>  Extra fields in the configuration panel. 
    /// </summary>
    [System.Reflection.Obfuscation]
    public class UserField : IUserField
    {
        protected string _id;

        protected string _name;

        protected string _description;

        protected UserFieldType _fieldType;

        protected string _value;
        

        protected string _cardField;

        protected string _dataSource;

        protected bool _merge;

        /// <summary>
        /// Readonly and returned as-is by Options, so callers add and remove options on this very
        /// list, and the list itself can never be replaced.
        /// </summary>
        protected readonly List<IUserFieldOption> _options = 
            new List<IUserFieldOption>();

        /// <summary>
        /// Initialized here rather than in either constructor, so PACS starts as an empty string
        /// for both constructors.
        /// </summary>
        protected string _pacs = "";


        /// <summary>
        /// Every string is set to empty except _dataSource, which stays null; _merge is false and
        /// _fieldType is None.
        /// </summary>
        public UserField()
        {
            _id = string.Empty;
            _name = string.Empty;
            _description = string.Empty;
            _fieldType = UserFieldType.None;
            _value = string.Empty;
            _cardField = string.Empty;
        }

        /// <summary>
        /// Arguments are stored as given, nulls included. _dataSource stays null and _merge false,
        /// as in the default constructor.
        /// </summary>
        public UserField(
            string id, 
            string name, 
            string description, 
            UserFieldType fieldType, 
            string value,
            string cardField)
        {
            _id = id;
            _name = name;
            _description = description;
            _fieldType = fieldType;
            _value = value;
            _cardField = cardField;
        }

        public string ID
        {
            get { return _id; }
            set { _id = value; }
        }

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }

        public UserFieldType FieldType
        {
            get { return _fieldType; }
            set { _fieldType = value; }
        }

        public string Value
        {
            get { return _value; }
            set { _value = value; }
        }

        public ICollection<IUserFieldOption> Options
        {
            get { return _options; }
        }        


        public string CardField
        {
            get { return _cardField; }
            set { _cardField = value; }
        }

        public string DataSource
        {
            get { return _dataSource; }
            set { _dataSource = value; }
        }

        public string PACS
        {
            get { return _pacs; }
            set { _pacs = value; }
        }

        public bool Merge
        {
            get { return _merge; }
            set { _merge = value; }
        }
    }
}
