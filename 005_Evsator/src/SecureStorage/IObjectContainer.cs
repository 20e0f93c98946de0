/*
 * A block-based store of named text, binary and file objects. The Store and Retrieve overloads
 * move data in and out, and the overwrite flag chooses whether an existing name may be replaced.
 * The directory maps names to entries, and a name spec with a predicate selects the entries to
 * list or remove.
 */
using System;
using System.Collections.Generic;
namespace Evsator.SecureStorage
{
    public interface IObjectContainer : IDisposable
    {
        void Close();

        void Describe();

        int BlockSize { get; }

        string RetrieveStringObject(string objectName);

        byte[] RetrieveBinaryObject(string objectName);

        bool RetrieveToFile(string objectName, string filePath);

        bool RetrieveToFile(string objectName, string filePath, bool overwrite);

        bool StoreObject(string objectName, string obj);

        bool StoreObject(string objectName, string obj, bool overwrite);

        bool StoreObject(string objectName, byte[] obj);

        bool StoreObject(string objectName, byte[] obj, bool overwrite);

        bool StoreFileObject(string objectName, string filePath);

        bool StoreFileObject(string objectName, string filePath, bool overwrite);

        bool RenameObject(string currentName, string newName);

        Dictionary<string, IObjectEntry> GetContainerDirectory();

        Dictionary<string, IObjectEntry> GetContainerDirectory(string spec, PredicateOperation predicate);

        /// <summary>
        /// Removes the entries whose names match spec under the given predicate.
        /// </summary>
        void RemoveObject(string spec, PredicateOperation predicate);
    }
}
