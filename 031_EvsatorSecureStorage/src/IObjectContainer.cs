/*
 * Declares the contract for a disposable store of named text or binary objects, which can be
 * stored, retrieved, renamed, listed and removed, with listing and removal choosing names by a
 * PredicateOperation match against a spec string.
 */
using System;
using System.Collections.Generic;

namespace Evsator.SecureStorage
{
    /// <summary>
    /// A secure store container represents a container for opaque object, stored to
    /// a secure medium like a hard disk
    /// </summary>
    public interface IObjectContainer : IDisposable
    {
        /// <summary>
        /// SecureContainer's Dispose calls Close, so either one releases the open file stream.
        /// </summary>
        void Close();
        int BlockSize { get; }
        string RetrieveStringObject(string objectName);
        byte[] RetrieveBinaryObject(string objectName);
        /// <summary>
        /// In SecureContainer this overload passes overwrite as true.
        /// </summary>
        bool RetrieveToFile(string objectName, string filePath);
        bool RetrieveToFile(string objectName, string filePath, bool overwrite);
        /// <summary>
        /// In SecureContainer, overloads without overwrite pass true; an existing name with
        /// overwrite false returns false.
        /// </summary>
        bool StoreObject(string objectName, string obj);
        bool StoreObject(string objectName, string obj, bool overwrite);
        bool StoreObject(string objectName, byte[] obj);
        bool StoreObject(string objectName, byte[] obj, bool overwrite);
        bool StoreFileObject(string objectName, string filePath);
        bool StoreFileObject(string objectName, string filePath, bool overwrite);
        bool RenameObject(string currentName, string newName);
        Dictionary<string, IObjectEntry> GetContainerDirectory();
        /// <summary>
        /// The result is keyed by object name and holds only occupied entries.
        /// </summary>
        Dictionary<string, IObjectEntry> GetContainerDirectory(string spec, PredicateOperation predicate);
        void RemoveObject(string spec, PredicateOperation predicate);
    }
}
