using System;

namespace Evsator.Application.Framework {

    /// <summary>
    /// A custom field defitnition for a smartcard.
    /// </summary>
    public interface ICustomField : IComparable<ICustomField> {

        /// <summary>
        /// The custom field name.
        /// </summary>
        String Name { get; set; }
        
        /// <summary>
        /// The custom field value.
        /// </summary>
        String Value { get; set; }
    }
}
