using Evsator.Application.Framework.Config;

namespace Evsator.Application.Framework {
    public interface IConfigurationSerializer {
        /// <summary>
        /// Read a uses-settings item.
        /// </summary>
        T Get<T>(string name);

        /// <summary>
        /// Write a user-settings item.
        /// </summary>
        void Set(string name, object element);

        /// <summary>
        /// Retrieve the user settings item names.
        /// </summary>
        string[] Names { get; }

        /// <summary>
        /// Remove a user-setting given the key.
        /// </summary>
        /// <param name="name">Name of the key to remove</param>
        void Remove(string name);

        /// <summary>
        /// Clear all user-settings.
        /// </summary>
        void Clear();
    }
}
