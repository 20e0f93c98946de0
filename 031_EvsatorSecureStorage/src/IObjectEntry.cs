using System;

namespace Evsator.SecureStorage
{
    /// <summary>
    /// Type of object stored
    /// </summary>
    public enum ObjectType
    {
        /// <summary>
        /// Unknown marks a free entry.
        /// </summary>
        Unknown,
        Text,
        Binary
    }

    /// <summary>
    /// Predicate operations
    /// </summary>
    public enum PredicateOperation
    {
        /// <summary>
        /// The object name matches the spec (ignoring case)
        /// </summary>
        Equal,
        /// <summary>
        /// The object name does not match the spec exactly
        /// </summary>
        NotEqual,
        /// <summary>
        /// The object name starts with the spec (ignoring case)
        /// </summary>
        StartsWith,
        /// <summary>
        /// The object name ends with the spec (ignoring case)
        /// </summary>
        EndsWith,
        /// <summary>
        /// The object name contains the spec (ignoring case)
        /// </summary>
        Has,

    }

    /// <summary>
    /// Read-only view of a stored item as returned by the directory listings.
    /// </summary>
    public interface IObjectEntry : IComparable<IObjectEntry>
    {
        bool Free { get; }
        string Name { get; }
        int InitialBlock { get; }
        int Size { get; }
        /// <summary>
        /// Pages allocated on disk, which can be more than Size needs.
        /// </summary>
        int BlocksOnDisk { get; }
        ObjectType Type { get; }
    }
}
