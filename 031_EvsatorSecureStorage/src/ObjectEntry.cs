using System;
using System.IO;

namespace Evsator.SecureStorage
{
    /// <summary>
    /// One row of the container's entry table; a new entry is free.
    /// </summary>
    internal class ObjectEntry : IObjectEntry
    {
        /// <summary>
        /// Bytes one serialized entry may take.
        /// </summary>
        private const int MAX_ENTRY_SIZE = 128;

        public bool Free { get; set; } = true;
        public string Name { get; set; } = string.Empty;
        public int InitialBlock { get; set; }
        public int Size { get; set; }
        public int BlocksOnDisk { get; set; }
        public ObjectType Type { get; set; }

        public int CompareTo(IObjectEntry other)
        {
            return InitialBlock.CompareTo(other.InitialBlock);
        }

        internal static byte[] ToByteArray(ObjectEntry entry)
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter writer = new BinaryWriter(ms);
            writer.Write(entry.Free);
            writer.Write(entry.Name ?? string.Empty);
            writer.Write(entry.InitialBlock);
            writer.Write(entry.Size);
            writer.Write(entry.BlocksOnDisk);
            writer.Write((int)entry.Type);
            if (ms.Length > MAX_ENTRY_SIZE)
            {
                throw new ArgumentException("Object name too long: " + entry.Name);
            }
            return ms.ToArray();
        }

        internal static ObjectEntry FromByteArray(byte[] bytes)
        {
            BinaryReader reader = new BinaryReader(new MemoryStream(bytes));
            return new ObjectEntry
            {
                Free = reader.ReadBoolean(),
                Name = reader.ReadString(),
                InitialBlock = reader.ReadInt32(),
                Size = reader.ReadInt32(),
                BlocksOnDisk = reader.ReadInt32(),
                Type = (ObjectType)reader.ReadInt32()
            };
        }
    }
}
