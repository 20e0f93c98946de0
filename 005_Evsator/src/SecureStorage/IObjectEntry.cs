/*
 * A directory entry with name, type, size, first block, block count and a free flag; entries can
 * be compared with each other.
 */
using System;
namespace Evsator.SecureStorage
{
    public interface IObjectEntry : IComparable<IObjectEntry>
    {
        bool Free { get; }
        string Name { get; }
        int InitialBlock { get; }
        int Size { get; }
        int BlocksOnDisk { get; }
        ObjectType Type { get; }
    }
}
