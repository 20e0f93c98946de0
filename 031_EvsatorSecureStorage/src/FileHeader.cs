using System.Collections.Generic;
using System.IO;

namespace Evsator.SecureStorage
{
    /// <summary>
    /// Page 0 of a container: signature, block size, table length and table pages in clear, then the
    /// wrapped secret key in clear, then the delete chain (encrypted on disk).
    /// </summary>
    internal class FileHeader
    {
        /// <summary>
        /// Delete chain slots; they fit in one 4 KB page after the 144 clear bytes.
        /// </summary>
        private const int DELETE_CHAIN_SLOTS = 256;

        internal int signature;
        internal int blockSize;
        internal int containerLength;
        internal int containerBlocks;
        internal byte[] secretKey;
        internal List<DeleteChainEntry> deleteChain = new List<DeleteChainEntry>();

        private FileHeader()
        {
        }

        internal FileHeader(int signature, int containerLength, int containerBlocks, int blockSize, byte[] secretKey)
        {
            this.signature = signature;
            this.containerLength = containerLength;
            this.containerBlocks = containerBlocks;
            this.blockSize = blockSize;
            this.secretKey = secretKey;
            for (int i = 0; i < DELETE_CHAIN_SLOTS; i++)
            {
                deleteChain.Add(new DeleteChainEntry());
            }
        }

        internal static byte[] ToByteArray(FileHeader header)
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter writer = new BinaryWriter(ms);
            writer.Write(header.signature);
            writer.Write(header.blockSize);
            writer.Write(header.containerLength);
            writer.Write(header.containerBlocks);
            writer.Write(header.secretKey);
            writer.Write(header.deleteChain.Count);
            foreach (DeleteChainEntry entry in header.deleteChain)
            {
                writer.Write(entry._startBlock);
                writer.Write(entry._contiguousBlocks);
            }
            return ms.ToArray();
        }

        internal static FileHeader FromByteArray(byte[] bytes)
        {
            BinaryReader reader = new BinaryReader(new MemoryStream(bytes));
            FileHeader header = new FileHeader();
            header.signature = reader.ReadInt32();
            header.blockSize = reader.ReadInt32();
            header.containerLength = reader.ReadInt32();
            header.containerBlocks = reader.ReadInt32();
            header.secretKey = reader.ReadBytes(128);
            int count = reader.ReadInt32();
            for (int i = 0; i < count; i++)
            {
                header.deleteChain.Add(new DeleteChainEntry { _startBlock = reader.ReadInt32(), _contiguousBlocks = reader.ReadInt32() });
            }
            return header;
        }
    }
}
