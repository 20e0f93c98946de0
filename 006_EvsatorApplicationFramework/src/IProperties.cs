using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework {

    /// <summary>
    /// A set of properties that describe an object.
    /// </summary>
    public interface IProperties {

        /// <summary>
        /// A collection of property keys.
        /// </summary>
        IEnumerable<String> Keys { get; }

        /// <summary>
        /// Get the associated property value by key.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>The value associated with <paramref name="key" />.</returns>
        String this[String key] { get; }
    }
}
