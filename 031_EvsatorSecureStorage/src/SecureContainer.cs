using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Evsator.SecureStorage
{
    /// <summary>
    /// Encrypted container for objects
    /// </summary>
    /// <remarks>
    /// This class provides the functionality for a secure
    /// container where objects can be stored and retrieved.
    /// </remarks>
    internal class SecureContainer : IObjectContainer
    {
        /// <summary>
        /// Container Signature
        /// </summary>
        private const int SIGNATURE = 0x7531CAFE;
        /// <summary>
        /// Minimum number of objects that can be saved to the container
        /// </summary>
        private const int MIN_OBJECTS = 32;
        /// <summary>
        /// Maximum number of objects that can be saved to the container
        /// </summary>
        private const int MAX_OBJECTS = 16 * 1024;
        /// <summary>
        /// 1K
        /// </summary>
        private const int SIZE_1K = 1024;
        /// <summary>
        /// Disk block size
        /// </summary>
        private const int PAGE_SIZE = 4 * SIZE_1K;
        /// <summary>
        /// Size in bytes of the object entry
        /// </summary>
        private const int OBJECT_ENTRY_SIZE = SIZE_1K >> 3;

        /// <summary>
        /// Container cache which stores the cryptographic provider (one provider per container path)
        /// This way we eliminate the relatively expensive process of creating a new provider for every request
        /// </summary>
        private static readonly IDictionary<string, CryptoProvider> cpCache = new Dictionary<string, CryptoProvider>();

        private FileHeader _header;
        private FileStream _fileStream;
        private CryptoProvider _crypto;
        private Random _rand;


        private int _maxObjects;
        private List<ObjectEntry> _objectEntries;

        public Object SyncRoot = new Object();

        /// <summary>
        /// Private constructor - it cannot be instantiated from outside of this class
        /// </summary>
        private SecureContainer()
        {
        }

        /// <summary>
        /// Create a container
        /// </summary>
        /// <param name="containerPath">Path where container will be created</param>
        /// <param name="key">Opaque key</param>
        /// <param name="maxObjects">Maximum number of objects to support in this container</param>
        /// <param name="overwrite">Overwrite existing file if it exists</param>
        /// <returns>An instance of Secure Container</returns>
        public static IObjectContainer CreateContainer(string containerPath, byte[] key, int maxObjects, bool overwrite)
        {
            if (String.IsNullOrEmpty(containerPath))
            {
                throw new ArgumentException();
            }
            if (maxObjects <= MIN_OBJECTS)
            {
                maxObjects = MIN_OBJECTS;
            }
            if (maxObjects > MAX_OBJECTS)
            {
                maxObjects = MAX_OBJECTS;
            }

            // container contains at least min objects
            SecureContainer secureContainer = new SecureContainer();
            secureContainer._objectEntries = new List<ObjectEntry>(maxObjects);
            secureContainer._maxObjects = maxObjects;
            // create empty objects
            for (int i = 0; i < maxObjects; i++)
            {
                secureContainer._objectEntries.Add(new ObjectEntry());
            }

            byte[] versionBytes = SecureContainer.ToByteArray(secureContainer);
            // disk blocks = page size
            int totalBytes = versionBytes.Length + (maxObjects * OBJECT_ENTRY_SIZE);
            // Round up to whole pages: 32 entries of 128 bytes plus an 8-byte prefix gives 4104
            // bytes, which needs 2 pages of 4096.
            int extraBytes = totalBytes % PAGE_SIZE;
            int containerBlocks = (totalBytes / PAGE_SIZE) + (extraBytes > 0 ? 1 : 0);

            secureContainer._crypto = new CryptoProvider(key, false);
            // The provider is cached under the path, so a later OpenContainer on the same path
            // reuses it and ignores the key passed there.
            cpCache[containerPath] = secureContainer._crypto;

            FileHeader header = new FileHeader(SIGNATURE, versionBytes.Length, containerBlocks, PAGE_SIZE, secureContainer._crypto.EncryptedSecretKey);
            byte[] headerBytes = FileHeader.ToByteArray(header);

            Random rand = new Random((int)DateTime.Now.Ticks);

            // header block plus container blocks, filled with random bytes
            byte[] bootBytes = new byte[(containerBlocks + 1) * PAGE_SIZE];
            rand.NextBytes(bootBytes);

            FileStream fs = new FileStream(containerPath, overwrite ? FileMode.Create : FileMode.CreateNew, FileAccess.Write, FileShare.None);

            // copy clear text header and container boot (unencrypted) blocks
            Array.Copy(headerBytes, bootBytes, headerBytes.Length);
            // The serialized entry table starts at the second page, so page 0 is the header and
            // pages 1..containerBlocks are the table.
            Array.Copy(versionBytes, 0, bootBytes, header.blockSize, versionBytes.Length);
            // The first 16 bytes hold four ints and are followed by the encrypted secret key;
            // these stay in clear text so OpenContainer can read the signature, sizes and key
            // before any decryption.
            int offset = 16 + header.secretKey.Length;
            // clear text header
            fs.Write(bootBytes, 0, offset);
            // encrypted remainder of header block
            byte[] encryptedBytes = secureContainer._crypto.Encrypt(bootBytes, offset, header.blockSize - offset);
            fs.Write(encryptedBytes, 0, encryptedBytes.Length);
            // encrypted container blocks
            encryptedBytes = secureContainer._crypto.Encrypt(bootBytes, header.blockSize, header.blockSize * containerBlocks);
            fs.Write(encryptedBytes, 0, encryptedBytes.Length);

            fs.Close();
            // The write stream is closed and the file is reopened for read/write, so the returned
            // instance always goes through the same load path as an existing container.
            return OpenContainer(containerPath, key);
        }

        /// <summary>
        /// Clear the provider cache
        /// </summary>
        public static void ClearCache()
        {
            cpCache.Clear();
        }

        /// <summary>
        /// Open an existing container
        /// </summary>
        /// <param name="containerPath">Container path</param>
        /// <param name="key">Opaque key</param>
        /// <returns>An instance of secure container</returns>
        public static IObjectContainer OpenContainer(string containerPath, byte[] key)
        {
            if (String.IsNullOrEmpty(containerPath))
            {
                throw new ArgumentException();
            }

            // This first pass reads only the clear-text prefix; the signature is checked before
            // the full header and table are read.
            FileStream fs = new FileStream(containerPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None);
            BinaryReader reader = new BinaryReader(fs);
            int seed = reader.ReadInt32();
            int headerSize = reader.ReadInt32();
            reader.ReadInt32();
            int fileChunks = reader.ReadInt32();
            // The size here must match the secret key length written by FileHeader, or the
            // clear-text prefix offset used below will be wrong.
            byte[] encyptedSecretKey = reader.ReadBytes(SIZE_1K / 8);
            reader.Close();
            fs.Close();

            if (seed != SIGNATURE)
            {
                throw new ApplicationException("Invalid secure container file");
            }
            // The file stays open with FileShare.None for the life of the returned instance, so
            // only one open container per file can exist at a time.
            fs = new FileStream(containerPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None);
            try
            {
                // The first header int is used as the page size; page 0 plus every table page is
                // read in one buffer.
                byte[] objectBytes = new byte[headerSize * (fileChunks + 1)];
                // read live and encrypted portion of header and container
                fs.Read(objectBytes, 0, objectBytes.Length);

                // create provider based on opaque key
                CryptoProvider cp;
                // A cached provider wins over the key argument, and ClearCache is the only way to
                // make a new key take effect for a path already seen.
                if (cpCache.ContainsKey(containerPath))
                {
                    cp = cpCache[containerPath];
                }
                else
                {
                    cp = new CryptoProvider(key, false);
                    // get internal secret key from the container header
                    cp.EncryptedSecretKey = encyptedSecretKey;
                    cpCache[containerPath] = cp;
                }

                // total clear text bytes to read = 16 (int) + 128 (bytes structure)
                int count = 16 + encyptedSecretKey.Length;
                MemoryStream stream = new MemoryStream();
                // copy clear text header
                stream.Write(objectBytes, 0, count);

                // decrypt boot block
                byte[] bytes = cp.Decrypt(objectBytes, count, headerSize - count);
                stream.Write(bytes, 0, bytes.Length);
                bytes = cp.Decrypt(objectBytes, headerSize, fileChunks * headerSize);
                stream.Write(bytes, 0, bytes.Length);

                objectBytes = stream.ToArray();
                FileHeader header = FileHeader.FromByteArray(objectBytes);
                // The table starts at one page offset and its serialized length comes from the
                // header, so the random padding after it is never parsed.
                SecureContainer obj = SecureContainer.FromByteArray(objectBytes, header.blockSize, header.containerLength);

                obj._header = header;
                obj._fileStream = fs;
                obj._crypto = cp;
                obj._rand = new Random((int)DateTime.Now.Ticks);

                return obj;
            }
            catch (Exception)
            {
                // Only a failure after the signature check closes the stream here; an exception
                // from the first read leaves that stream unclosed.
                fs.Close();
                throw;
            }
        }

        /// <summary>
        /// Convert this instance to a byte array
        /// </summary>
        /// <param name="obj">Object to convert to byte array</param>
        /// <returns>Byte array representing this instance</returns>
        public static byte[] ToByteArray(SecureContainer obj)
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter writer = new BinaryWriter(ms);
            writer.Write(obj._maxObjects);
            if (obj._objectEntries == null)
            {
                writer.Write((int)0);
            }
            else
            {
                writer.Write(obj._objectEntries.Count);
                for (int i = 0; i < obj._objectEntries.Count; i++)
                {
                    byte[] bytes = ObjectEntry.ToByteArray(obj._objectEntries[i]);
                    // Each entry is written with a length prefix, so FromByteArray can read
                    // entries of any size in sequence.
                    writer.Write(bytes.Length);
                    if (bytes.Length > 0)
                    {
                        writer.Write(bytes);
                    }
                }
            }
            return ms.ToArray();
        }

        /// <summary>
        /// Convert byte array to an instance of this class
        /// </summary>
        /// <param name="bytes">Byte array to convert</param>
        /// <returns>Instance of this class based on given byte array</returns>
        public static SecureContainer FromByteArray(byte[] bytes)
        {
            return SecureContainer.FromByteArray(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Convert byte array to an instance of this class
        /// This method start reading the bytes from index position
        /// </summary>
        /// <param name="bytes">Byte array to convert</param>
        /// <param name="index">Start Index</param>
        /// <param name="count">Count</param>
        /// <returns>Instance of this class based on given byte array</returns>
        public static SecureContainer FromByteArray(byte[] bytes, int index, int count)
        {
            SecureContainer newObject = new SecureContainer();
            MemoryStream ms = new MemoryStream(bytes, index, count);
            BinaryReader reader = new BinaryReader(ms);
            newObject._maxObjects = reader.ReadInt32();
            newObject._objectEntries = new List<ObjectEntry>();
            // A count of zero, which is written when the entry list is null, gives an empty list.
            int objectCount = reader.ReadInt32();
            if (objectCount > 0)
            {
                for (int i = 0; i < objectCount; i++)
                {
                    int size = reader.ReadInt32();
                    byte[] ba = reader.ReadBytes(size);
                    newObject._objectEntries.Add(ObjectEntry.FromByteArray(ba));
                }
            }
            return newObject;
        }

        /// <summary>
        /// Convert bytes to number of pages
        /// </summary>
        /// <param name="sizeInBytes">Size that needs to be accommodated</param>
        /// <returns>Number of pages needed</returns>
        private int BytesToPages(int sizeInBytes)
        {
            int basePages = sizeInBytes / _header.blockSize;
            // Partial pages round up: with 4096-byte pages, 1 byte gives 1 page and 4097 bytes
            // give 2. Zero bytes give 0 pages.
            int extraPages = (sizeInBytes % _header.blockSize) > 0 ? 1 : 0;
            return basePages + extraPages;
        }

        /// <summary>
        /// Update header, including all bytes for this instance of the file
        /// </summary>
        private void UpdateHeader()
        {
            lock (SyncRoot)
            {
                byte[] headerBytes = FileHeader.ToByteArray(_header);

                // first block holds the header
                byte[] bootBytes = new byte[_header.blockSize];
                // fill with random bytes
                // to make container as secure as possible
                _rand.NextBytes(bootBytes);

                // copy header to boot bytes
                Array.Copy(headerBytes, bootBytes, headerBytes.Length);
                int offset = 16 + _header.secretKey.Length;

                // build header block in memory
                MemoryStream stream = new MemoryStream();
                // clear text header and boot block
                stream.Write(bootBytes, 0, offset);
                // header encrypted boot block
                byte[] byteArray = _crypto.Encrypt(bootBytes, offset, BlockSize - offset);
                stream.Write(byteArray, 0, byteArray.Length);

                _fileStream.Seek(0, SeekOrigin.Begin);
                _fileStream.Write(stream.ToArray(), 0, _header.blockSize);
            }
        }

        /// <summary>
        /// Update container with current number and sizes of secure
        /// objects.  This will call UpdateHeader if the size of the container
        /// increased since last update
        /// </summary>
        /// <returns>True if header was updated; otherwise false</returns>
        private bool UpdateContainer()
        {
            bool headerUpdated = false;
            lock (SyncRoot)
            {
                byte[] versionBytes = SecureContainer.ToByteArray(this);
                // if container needs to expand, we should update the header
                if (_header.containerLength != versionBytes.Length)
                {
                    _header.containerLength = versionBytes.Length;
                    UpdateHeader();
                    headerUpdated = true;
                }

                // container should fit in the available containerBlocks
                byte[] encryptedBytes = new byte[_header.containerBlocks * _header.blockSize];
                // fill with random bytes
                // to make container as secure as possible
                _rand.NextBytes(encryptedBytes);
                // save container to memory for easier disk access
                Array.Copy(versionBytes, encryptedBytes, versionBytes.Length);
                // encrypt container bytes
                byte[] diskBytes = _crypto.Encrypt(encryptedBytes);

                // The table is always rewritten in full at page 1, right after the header page.
                _fileStream.Seek(_header.blockSize, SeekOrigin.Begin);
                _fileStream.Write(diskBytes, 0, diskBytes.Length);
            }
            return headerUpdated;
        }


        /// <summary>
        /// Find name (ignore case)
        /// </summary>
        /// <param name="objectName">Name of object to find</param>
        /// <returns>Position in object entries</returns>
        private int FindObject(string objectName)
        {
            if (string.IsNullOrEmpty(objectName))
            {
                return -1;
            }
            for (int i = 0; i < _objectEntries.Count; i++)
            {
                ObjectEntry objEntry = _objectEntries[i];
                // Names match ignoring case in the current culture, so "A" and "a" refer to the
                // same object.
                if (!objEntry.Free && objEntry.Name.Equals(objectName, StringComparison.CurrentCultureIgnoreCase))
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Retrieve object contents
        /// </summary>
        /// <param name="objectName">Name of secure object</param>
        /// <returns>Array of bytes or null</returns>
        private byte[] RetrieveObjectContents(string objectName)
        {
            byte[] objectBytes = null;
            lock (SyncRoot)
            {
                int existingObjectPos = FindObject(objectName);
                if (existingObjectPos != -1)
                {
                    ObjectEntry entry = _objectEntries[existingObjectPos];
                    _fileStream.Seek(entry.InitialBlock * _header.blockSize, SeekOrigin.Begin);
                    // read all blocks of the object
                    int length = entry.BlocksOnDisk * _header.blockSize;
                    byte[] buffer = new byte[length];

                    _fileStream.Read(buffer, 0, length);
                    byte[] plainText = _crypto.Decrypt(buffer);
                    objectBytes = new byte[entry.Size];
                    Array.Copy(plainText, objectBytes, entry.Size);
                }
            }
            return objectBytes;
        }

        /// <summary>
        /// Find best fit slot for an object of the given size
        /// </summary>
        /// <param name="size">Size of object that needs to be accommodated</param>
        /// <returns>Chain position of best fit slot or -1</returns>
        private int FindBestFitSlot(int size)
        {
            int pages = BytesToPages(size);
            int closestSizeAvail = int.MaxValue;
            int bestChainPosition = -1;
            for (int i = 0; i < _header.deleteChain.Count; i++)
            {
                DeleteChainEntry entry = _header.deleteChain[i];
                // A start block of 0 marks an unused chain slot; page 0 is the header, so no
                // object can start there.
                if (entry._startBlock == 0)
                {
                    continue; // empty slot
                }

                // An exact page match ends the search at once; otherwise the slot with the least
                // surplus pages wins.
                if (pages == entry._contiguousBlocks)
                {
                    bestChainPosition = i;
                    break;
                }
                else
                {
                    if (pages < entry._contiguousBlocks)
                    {
                        int difference = entry._contiguousBlocks - pages;
                        if (difference < closestSizeAvail)
                        {
                            closestSizeAvail = difference;
                            bestChainPosition = i;
                        }
                    }
                }
            }
            return bestChainPosition;
        }

        /// <summary>
        /// Make object buffer (encrypted) from bytes
        /// </summary>
        /// <param name="bytes">Bytes to save</param>
        /// <returns>Encrypted bytes ready to be written</returns>
        private byte[] MakeObjectBuffer(byte[] bytes)
        {
            int pages = this.BytesToPages(bytes.Length);
            byte[] pageBytes = new byte[pages * _header.blockSize];
            _rand.NextBytes(pageBytes);
            // The data is padded with random bytes to a whole number of pages before encryption,
            // so the written length is always a multiple of the page size.
            Array.Copy(bytes, pageBytes, bytes.Length);
            return _crypto.Encrypt(pageBytes);
        }

        /// <summary>
        /// Append to container - object could span multiple blocks
        /// </summary>
        /// <param name="bytes">Bytes that represent the object we need to store</param>
        /// <returns>Position where new object was saved</returns>
        private int AppendToContainer(byte[] bytes)
        {
            // The file length is always a whole number of pages, so the current length divided by
            // the page size is the index of the new first page.
            int initBlock = (int)(_fileStream.Length / _header.blockSize);
            byte[] pageBytes = MakeObjectBuffer(bytes);
            _fileStream.Seek(_fileStream.Length, SeekOrigin.Begin);
            _fileStream.Write(pageBytes, 0, pageBytes.Length);
            return initBlock;
        }

        /// <summary>
        /// Find first free entry
        /// </summary>
        /// <returns>Index of first free entry</returns>
        private int FindFirstFreeObjectEntry()
        {
            int entryIndex = -1;
            for (int i = 0; i < _objectEntries.Count; i++)
            {
                ObjectEntry entry = _objectEntries[i];
                if (entry.Free)
                {
                    entryIndex = i;
                    break;
                }
            }
            return entryIndex;
        }

        /// <summary>
        /// Write an object to an existing known position
        /// in the container
        /// </summary>
        /// <param name="firstBlock">First block to save object to</param>
        /// <param name="bytes">Bytes to save</param>
        private void WriteObject(int firstBlock, byte[] bytes)
        {
            byte[] pageBytes = MakeObjectBuffer(bytes);
            _fileStream.Seek(firstBlock * _header.blockSize, SeekOrigin.Begin);
            _fileStream.Write(pageBytes, 0, pageBytes.Length);
        }

        /// <summary>
        /// Return a vacated contiguous to the delete chain
        /// </summary>
        /// <param name="initialBlock">First block in contiguous block</param>
        /// <param name="contiguousBlocks">Number of contiguous blocks</param>
        /// <returns>True if slot could be put in chain, false otherwise</returns>
        private bool ReturnToDeletedChain(int initialBlock, int contiguousBlocks)
        {
            for (int i = 0; i < _header.deleteChain.Count; i++)
            {
                // The first unused slot is taken; when all slots are in use this returns false and
                // the freed pages are not tracked for reuse.
                if (_header.deleteChain[i]._startBlock <= 0)
                {
                    _header.deleteChain[i]._startBlock = initialBlock;
                    _header.deleteChain[i]._contiguousBlocks = contiguousBlocks;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Store an object in this secure container
        /// </summary>
        /// <param name="objectName">Name of object</param>
        /// <param name="bytes">Byte array to save</param>
        /// <param name="objectType">Object type</param>
        /// <param name="overwrite">allow overwriting the object if it already exists</param>
        /// <returns>True if the object was saved</returns>
        private bool StoreObjectContents(string objectName, byte[] bytes, ObjectType objectType, bool overwrite)
        {
            bool stored = false;
            bool headerUpdateRequired = false;

            lock (SyncRoot)
            {
                // first see if an existing object can be used
                int existingObjectPos = FindObject(objectName);
                // An existing name with overwrite off returns false before anything is written.
                if (existingObjectPos >= 0 && !overwrite)
                {
                    return false;
                }

                // how many bytes will this take and how many blocks on disk
                int bytesNeeded = BytesToPages(bytes.Length);

                // easy, existing object
                // we can check if the block size on disk is enough
                // if so, no movement is needed, otherwise we need to find a way
                if (existingObjectPos >= 0)
                {
                    ObjectEntry objEntry = _objectEntries[existingObjectPos];
                    int curByteSize = objEntry.BlocksOnDisk * _header.blockSize;
                    // When the data fits in the pages the object already has, it is rewritten in
                    // place. BlocksOnDisk shrinks to the new page count, so any pages past that
                    // are no longer tracked.
                    if (bytes.Length <= curByteSize)
                    {
                        objEntry.Free = false;
                        objEntry.Name = objectName;
                        objEntry.Size = bytes.Length;
                        objEntry.BlocksOnDisk = bytesNeeded;
                        objEntry.Type = objectType;
                        WriteObject(objEntry.InitialBlock, bytes);
                        stored = true;
                    }
                    else
                    {
                        // The old pages and the borrowed slot swap places: the object's former
                        // pages take over that chain slot, so no extra chain slot is needed.
                        int chainPosition = FindBestFitSlot(bytes.Length);
                        // found a spot in the delete chain for our object
                        if (chainPosition > 0)
                        {
                            // return the currently allocated blocks and borrow from deleted chain
                            objEntry.Free = false;
                            DeleteChainEntry chainEntry = _header.deleteChain[chainPosition];
                            int initialBlockTemp = chainEntry._startBlock;
                            int contiguousBlocksTemp = chainEntry._contiguousBlocks;
                            // put in the delete chain current blocks holding the object
                            chainEntry._startBlock = objEntry.InitialBlock;
                            chainEntry._contiguousBlocks = objEntry.BlocksOnDisk;
                            // set object entry with data from what came out of the loaned
                            // chain point
                            objEntry.Size = bytes.Length;
                            objEntry.InitialBlock = initialBlockTemp;
                            objEntry.BlocksOnDisk = contiguousBlocksTemp;
                            objEntry.Type = objectType;
                            WriteObject(objEntry.InitialBlock, bytes);
                            headerUpdateRequired = true;
                            stored = true;
                        }
                        else
                        {
                            // we need to grow the container
                            int pagePosition = AppendToContainer(bytes);

                            // The old pages go back to the chain only if a free slot exists. The
                            // header is written right away because this branch leaves
                            // headerUpdateRequired false.
                            if (ReturnToDeletedChain(objEntry.InitialBlock, objEntry.BlocksOnDisk))
                            {
                                UpdateHeader();
                            }

                            objEntry.Size = bytes.Length;
                            objEntry.InitialBlock = pagePosition;
                            objEntry.BlocksOnDisk = bytesNeeded;
                            objEntry.Free = false;
                            objEntry.Type = objectType;
                            stored = true;
                        }
                    }
                }
                // not existing object
                else
                {
                    int freeObjectEntry = FindFirstFreeObjectEntry();
                    if (freeObjectEntry < 0)
                    {
                        throw new ApplicationException("Maximum number of objects (" + _maxObjects + ")in secure container has been reached ");
                    }
                    // find best fit in deleted chain and append
                    ObjectEntry objEntry = _objectEntries[freeObjectEntry];
                    // A reused slot keeps its full page count in BlocksOnDisk even if the data
                    // needs fewer pages, so later in-place updates can use the extra space.
                    int chainPosition = FindBestFitSlot(bytes.Length);
                    if (chainPosition >= 0)
                    {
                        DeleteChainEntry chainEntry = _header.deleteChain[chainPosition];
                        objEntry.Free = false;
                        objEntry.Name = objectName;
                        objEntry.Size = bytes.Length;
                        objEntry.InitialBlock = chainEntry._startBlock;
                        objEntry.BlocksOnDisk = chainEntry._contiguousBlocks;
                        objEntry.Type = objectType;
                        // reset entry in delete chain
                        chainEntry._startBlock = 0;
                        chainEntry._contiguousBlocks = 0;

                        WriteObject(objEntry.InitialBlock, bytes);

                        headerUpdateRequired = true;
                        stored = true;
                    }
                    else
                    {
                        // we need to grow the container
                        int pagePosition = AppendToContainer(bytes);
                        // Page 0 is the header, so an append always returns a position above 0.
                        if (pagePosition > 0)
                        {
                            objEntry.Name = objectName;
                            objEntry.Size = bytes.Length;
                            objEntry.BlocksOnDisk = BytesToPages(objEntry.Size);
                            objEntry.InitialBlock = pagePosition;
                            objEntry.Free = false;
                            objEntry.Type = objectType;
                            stored = true;
                        }
                    }
                }
                // update container if object was added to it
                if (stored)
                {
                    // UpdateContainer already rewrote the header when the table length changed, so
                    // a second header write is skipped in that case.
                    if (UpdateContainer())
                    {
                        headerUpdateRequired = false;
                    }
                    if (headerUpdateRequired)
                    {
                        UpdateHeader();
                    }
                }
            }
            return stored;
        }

        #region IObjectContainer Members

        /// <summary>
        /// Close container
        /// </summary>
        public void Close()
        {
            // The stream is set to null, so calling Close or Dispose more than once does nothing
            // after the first call.
            if (_fileStream != null)
            {
                _fileStream.Close();
                _fileStream = null;
            }
        }

        /// <summary>
        /// Get block size (in bytes) for this container
        /// </summary>
        public int BlockSize
        {
            get
            {
                // Returns -1 on an instance whose header has not been loaded yet.
                if (_header == null)
                {
                    return -1;
                }
                else
                {
                    return _header.blockSize;
                }
            }
        }

        /// <summary>
        /// Retrieve a string object in the container
        /// </summary>
        /// <param name="objectName">Name of object to retrieve</param>
        /// <returns>String instance or null</returns>
        public string RetrieveStringObject(string objectName)
        {
            string objStr = null;
            byte[] bytes = this.RetrieveObjectContents(objectName);
            if (bytes != null)
            {
                objStr = Encoding.UTF8.GetString(bytes, 0, bytes.Length);
            }
            return objStr;
        }

        /// <summary>
        /// Retrieve a binary object in the container
        /// </summary>
        /// <param name="objectName">Name of object to retrieve</param>
        /// <returns>Array of bytes</returns>
        public byte[] RetrieveBinaryObject(string objectName)
        {
            return RetrieveObjectContents(objectName);
        }

        /// <summary>
        /// Retrieve into a file in the container
        /// </summary>
        /// <param name="objectName">Name of object to retrieve</param>
        /// <param name="filePath">Filepath to save object to</param>
        /// <returns>True if file was saved, false otherwise</returns>
        public bool RetrieveToFile(string objectName, string filePath)
        {
            return this.RetrieveToFile(objectName, filePath, true);
        }

        /// <summary>
        /// Retrieve into a file in the container
        /// </summary>
        /// <param name="objectName">Name of object to retrieve</param>
        /// <param name="filePath">Filepath to save object to</param>
        /// <param name="overwrite">Flag for overwriting the file if it already exists</param>
        /// <returns>True if file was saved, false otherwise</returns>
        public bool RetrieveToFile(string objectName, string filePath, bool overwrite)
        {
            // With overwrite off, an existing file returns false before the container is read.
            if (File.Exists(filePath) && !overwrite)
            {
                return false;
            }

            bool success = true;
            byte[] bytes = this.RetrieveObjectContents(objectName);
            if (bytes == null)
            {
                return false;
            }

            FileStream fs = null;
            try
            {
                fs = new FileStream(filePath, overwrite ? FileMode.Create : FileMode.CreateNew, FileAccess.Write, FileShare.None);
                fs.Write(bytes, 0, bytes.Length);
                fs.Close();
            }
            catch
            {
                success = false;
            }
            finally
            {
                if (fs != null)
                {
                    fs.Close();
                }
            }

            return success;
        }

        /// <summary>
        /// Store a string object in the container
        /// </summary>
        /// <param name="objectName">Name of object to store</param>
        /// <param name="obj">Object to store</param>
        /// <returns>True if object was saved, false otherwise</returns>
        public bool StoreObject(string objectName, string obj)
        {
            return this.StoreObject(objectName, obj, true);
        }

        /// <summary>
        /// Store a string object in the container
        /// </summary>
        /// <param name="objectName">Name of object to store</param>
        /// <param name="obj">Object to store</param>
        /// <param name="overwrite">Determines if object should be overwriten or only stored if it does not
        /// already exist</param>
        /// <returns>True if object was saved, false otherwise</returns>
        public bool StoreObject(string objectName, string obj, bool overwrite)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(obj);
            return this.StoreObjectContents(objectName, bytes, ObjectType.Text, overwrite);
        }

        /// <summary>
        /// Store a byte array object in the container
        /// </summary>
        /// <param name="objectName">Name of object to store</param>
        /// <param name="obj">Object to store</param>
        /// <returns>True if object was saved, false otherwise</returns>
        public bool StoreObject(string objectName, byte[] obj)
        {
            return this.StoreObject(objectName, obj, true);
        }

        /// <summary>
        /// Store a byte array object in the container
        /// </summary>
        /// <param name="objectName">Name of object to store</param>
        /// <param name="obj">Object to store</param>
        /// <param name="overwrite">Determines if object should be overwriten or only stored if it does not
        /// already exist</param>
        /// <returns>True if object was saved, false otherwise</returns>
        public bool StoreObject(string objectName, byte[] obj, bool overwrite)
        {
            return this.StoreObjectContents(objectName, obj, ObjectType.Binary, overwrite);
        }

        /// <summary>
        /// Store a file in the container
        /// The format doesn't matter - we will treat the file as a series of bytes
        /// </summary>
        /// <param name="objectName">Name of object to store</param>
        /// <param name="filePath">Path of file to save</param>
        /// <returns>True if file was saved, false otherwise</returns>
        public bool StoreFileObject(string objectName, string filePath)
        {
            return this.StoreFileObject(objectName, filePath, true);
        }

        /// <summary>
        /// Store a file in the container
        /// The format doesn't matter - we will treat the file as a series of bytes
        /// </summary>
        /// <param name="objectName">Name of object to store</param>
        /// <param name="filePath">Path of file to save</param>
        /// <param name="overwrite">Determines if object should be overwriten or only stored if it does not
        /// already exist</param>
        /// <returns>True if file was saved, false otherwise</returns>
        public bool StoreFileObject(string objectName, string filePath, bool overwrite)
        {
            FileStream fs = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.None);
            byte[] bytes = new byte[fs.Length];
            fs.Read(bytes, 0, (int)fs.Length);
            fs.Close();
            bool isStringObject;
            try
            {
                // The file is tagged Text when a UTF-8 decode and re-encode gives the same byte
                // count; otherwise it is tagged Binary. The contents are stored unchanged either
                // way.
                string str = Encoding.UTF8.GetString(bytes, 0, bytes.Length);
                byte[] bytes2 = Encoding.UTF8.GetBytes(str);
                isStringObject = bytes.Length == bytes2.Length;
            }
            catch
            {
                isStringObject = false;
            }
            return StoreObjectContents(objectName, bytes, isStringObject ? ObjectType.Text : ObjectType.Binary, overwrite);
        }

        /// <summary>
        /// Rename existing object in container
        /// </summary>
        /// <param name="currentName">Current name of object</param>
        /// <param name="newName">New name to use</param>
        /// <returns>True if object was renamed, false otherwise</returns>
        public bool RenameObject(string currentName, string newName)
        {
            if (String.IsNullOrEmpty(currentName))
            {
                return false;
            }

            if (String.IsNullOrEmpty(newName))
            {
                return false;
            }

            lock (SyncRoot)
            {
                int existingObjectPos = FindObject(currentName);
                if (existingObjectPos >= 0)
                {
                    int newNamePos = FindObject(newName);
                    if (newNamePos >= 0 && newNamePos != existingObjectPos)
                    {
                        return false;
                    }
                    ObjectEntry entry = _objectEntries[existingObjectPos];
                    // The new name must not belong to another entry, so no two entries share a
                    // name that FindObject treats as the same.
                    entry.Name = newName;
                    UpdateContainer();
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Get all objects in the container
        /// </summary>
        /// <returns>All objects in the container</returns>
        public Dictionary<string, IObjectEntry> GetContainerDirectory()
        {
            Dictionary<string, IObjectEntry> dict = new Dictionary<string, IObjectEntry>();
            lock (SyncRoot)
            {
                foreach (ObjectEntry entry in this._objectEntries)
                {
                    if (!entry.Free)
                    {
                        // Dictionary.Add throws on duplicate keys, and the key comparer is
                        // case-sensitive here.
                        dict.Add(entry.Name, entry);
                    }
                }
            }
            return dict;
        }

        /// <summary>
        /// Get a specific set of objects in the container
        /// </summary>
        /// <param name="spec">Spec object using as filter result</param>
        /// <param name="predicate">Operation to apply to spec</param>
        /// <returns>All objects in the container that match the criterias</returns>
        public Dictionary<string, IObjectEntry> GetContainerDirectory(string spec, PredicateOperation predicate)
        {
            Dictionary<string, IObjectEntry> dict = new Dictionary<string, IObjectEntry>();
            lock (SyncRoot)
            {
                foreach (ObjectEntry entry in this._objectEntries)
                {
                    if (!entry.Free)
                    {
                        switch (predicate)
                        {
                            case PredicateOperation.Equal:
                                if (entry.Name.Equals(spec, StringComparison.CurrentCultureIgnoreCase))
                                {
                                    dict.Add(entry.Name, entry);
                                }
                                break;
                            case PredicateOperation.NotEqual:
                                if (!entry.Name.Equals(spec, StringComparison.CurrentCultureIgnoreCase))
                                {
                                    dict.Add(entry.Name, entry);
                                }
                                break;
                            case PredicateOperation.StartsWith:
                                if (entry.Name.StartsWith(spec, StringComparison.CurrentCultureIgnoreCase))
                                {
                                    dict.Add(entry.Name, entry);
                                }
                                break;
                            case PredicateOperation.EndsWith:
                                if (entry.Name.EndsWith(spec, StringComparison.CurrentCultureIgnoreCase))
                                {
                                    dict.Add(entry.Name, entry);
                                }
                                break;
                            case PredicateOperation.Has:
                                if (entry.Name.IndexOf(spec, StringComparison.CurrentCultureIgnoreCase) >= 0)
                                {
                                    dict.Add(entry.Name, entry);
                                }
                                break;
                        }
                    }
                }
            }
            return dict;
        }

        public void RemoveObject(string spec, PredicateOperation predicate)
        {
            List<int> objectsToDelete = new List<int>();
            if (String.IsNullOrEmpty(spec))
            {
                throw new ArgumentException("Invalid spec");
            }

            lock (SyncRoot)
            {
                // first determine objects to delete
                int i = 0;
                foreach (ObjectEntry entry in this._objectEntries)
                {
                    if (!entry.Free)
                    {
                        switch (predicate)
                        {
                            case PredicateOperation.Equal:
                                if (entry.Name.Equals(spec, StringComparison.CurrentCultureIgnoreCase))
                                {
                                    objectsToDelete.Add(i);
                                }
                                break;
                            case PredicateOperation.NotEqual:
                                if (!entry.Name.Equals(spec, StringComparison.CurrentCultureIgnoreCase))
                                {
                                    objectsToDelete.Add(i);
                                }
                                break;
                            case PredicateOperation.StartsWith:
                                if (entry.Name.StartsWith(spec, StringComparison.CurrentCultureIgnoreCase))
                                {
                                    objectsToDelete.Add(i);
                                }
                                break;
                            case PredicateOperation.EndsWith:
                                if (entry.Name.EndsWith(spec, StringComparison.CurrentCultureIgnoreCase))
                                {
                                    objectsToDelete.Add(i);
                                }
                                break;
                            case PredicateOperation.Has:
                                if (entry.Name.IndexOf(spec, StringComparison.CurrentCultureIgnoreCase) >= 0)
                                {
                                    objectsToDelete.Add(i);
                                }
                                break;
                        }
                    }
                    i++;
                }

                // delete them if any
                if (objectsToDelete.Count > 0)
                {
                    for (i = 0; i < objectsToDelete.Count; i++)
                    {
                        ObjectEntry entry = _objectEntries[objectsToDelete[i]];
                        // put pages in deleted chain
                        this.ReturnToDeletedChain(entry.InitialBlock, entry.BlocksOnDisk);
                        // mark entry as free
                        entry.Free = true;
                        // A free entry must have an empty name and zero sizes, so serializing it
                        // gives the same bytes as a new entry.
                        entry.Name = string.Empty;
                        entry.BlocksOnDisk = 0;
                        entry.Size = 0;
                        entry.Type = ObjectType.Unknown;
                    }

                    UpdateContainer();
                }
            }
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Close();
        }

        #endregion
    }
}
