using System;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// The types of user defined fields.
	/// </summary>
	[Serializable]
    public enum UserFieldType
    {
        /// <summary>
        /// None is zero and is therefore the default value of an unassigned field type. Append new
        /// types after Password.
        /// </summary>
        None,
        Integer,
        Text,
        Date,
        MultipleChoice,
        Password,

        // The API's name for a multiple-choice field.
        Dropdown = MultipleChoice
    }
}
