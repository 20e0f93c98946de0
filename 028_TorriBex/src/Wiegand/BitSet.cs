using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TorriBex.Wiegand
{
    /// <summary>
    /// Bits are stored most significant first: index 0 is bit 31 of the first uint, index 32 is bit
    /// 31 of the second uint.
    /// </summary>
    public sealed class BitSet : ICollection, IEnumerable<Bit>, ICloneable, IEquatable<BitSet>
    {
        private const int BitsPerInt32 = 32;
        private const int BytesPerInt32 = 4;
        private const int BitsPerByte = 8;

        /// <summary>
        /// Incremented by Set so that a running enumeration can detect changes and throw.
        /// </summary>
        private int version;
        private int count;
        private uint[] dataArray;

        public BitSet(int count)
            : this(count, Bit.Zero)
        {
        }

        public BitSet(int count, Bit defaultValue)
        {
            if (count < 0)
            {
                throw new ArgumentOutOfRangeException("length");
            }

            // One uint per started group of 32 bits; 33 bits need two uints.
            this.dataArray = new uint[GetArrayLength(count, BitsPerInt32)];
            this.count = count;
            uint fillValue = (bool)defaultValue ? uint.MaxValue : 0;
            int i = 0;
            for (; i < dataArray.Length; i++)
            {
                dataArray[i] = fillValue;
            }

            // Clears the unused low bits of the last uint so padding never holds ones. For 40
            // bits, 64 - 40 = 24, so the mask keeps only the top 8 bits.
            if (count % BitsPerInt32 != 0)
            {
                dataArray[i - 1] &= uint.MaxValue << (dataArray.Length * BitsPerInt32) - count;
            }

            this.version = 0;
        }

        public BitSet(byte[] bytes)
            : this(bytes, 0, bytes.Length * BitsPerByte)
        {
        }

        public BitSet(byte[] bytes, int count)
            : this(bytes, 0, count)
        {
        }

        public BitSet(byte[] bytes, int start, int count)
        {
            if (bytes == null)
            {
                throw new ArgumentNullException("bytes");
            }

            // Keeps count * 8 within the range of int when bytes are turned into bits.
            if (count > 268435455)
            {
                throw new ArgumentOutOfRangeException("length");
            }

            int targetBytes = GetArrayLength(count, BitsPerByte);
            if (bytes.Length + start < targetBytes)
            {
                throw new ArgumentOutOfRangeException("length");
            }

            this.count = count;
            this.dataArray = new uint[GetArrayLength(count, BitsPerInt32)];
            this.version = 0;

            // Bytes are read most significant bit first, and start and count are measured in bits,
            // not bytes.
            bool[] bits = bytes
 .SelectMany(x => GetBits(x))
 .Skip(start)
 .Take(count).ToArray();
            int index = 0;
            int dataindex = 0;
            for (int i = 0; i < bits.Length; i++)
            {
                if (bits[i])
                {
                    uint permission = (uint)(1 << (31 - index));
                    this.dataArray[dataindex] = this.dataArray[dataindex] | permission;
                }

                index++;
                if (index == 32)
                {
                    index = 0;
                    dataindex++;
                }
            }
        }

        private IEnumerable<bool> GetBits(byte @byte)
        {
            for (int i = 0; i < BitsPerByte; i++)
            {
                // Takes the top bit and then shifts left, so the bits come out from bit 7 down to
                // bit 0.
                yield return ((@byte & 128) == 0) ? false : true;
                @byte <<= 1;
            }
        }

        private BitSet(uint[] values)
        {
            if (values == null)
            {
                throw new ArgumentNullException("values");
            }

            if (values.Length > Int32.MaxValue / BitsPerInt32)
            {
                throw new ArgumentException();
            }

            this.dataArray = new uint[values.Length];
            // Every bit of every uint counts, so the count is always a multiple of 32.
            this.count = values.Length * BitsPerInt32;
            Array.Copy(values, this.dataArray, values.Length);
            this.version = 0;
        }

        /// <summary>
        /// Takes the first count bits of bits, including any bits in the last copied uint beyond
        /// count; throws if count needs more uints than bits holds.
        /// </summary>
        public BitSet(BitSet bits, int count)
        {
            if (bits == null)
            {
                throw new ArgumentNullException("bits");
            }

            int arrayLength = GetArrayLength(count, BitsPerInt32);
            this.dataArray = new uint[arrayLength];
            this.count = count;
            Array.Copy(bits.dataArray, this.dataArray, arrayLength);
            this.version = bits.version;
        }

        public BitSet(BitSet bits) : this(bits, bits.Count)
        {
        }

        public Bit this[int index]
        {
            get { return this.Get(index); }
            set { this.Set(index, value); }
        }

        public int Count
        {
            get { return this.count; }
        }

        public static BitSet operator <<(BitSet set1, int count)
        {
            return set1.ShiftLeft(count);
        }

        public static BitSet operator >>(BitSet set1, int count)
        {
            return set1.ShiftRight(count);
        }

        public static BitSet operator &(BitSet set1, BitSet set2)
        {
            return set1.And(set2);
        }

        public static BitSet operator |(BitSet set1, BitSet set2)
        {
            return set1.Or(set2);
        }

        public static BitSet operator ^(BitSet set1, BitSet set2)
        {
            return set1.Xor(set2);
        }

        public static BitSet operator ~(BitSet set1)
        {
            return set1.Not();
        }

        public BitSet And(byte[] value)
        {
            return this.And(new BitSet(value));
        }

        /// <summary>
        /// Both sets must hold the same number of bits; the result is new and neither operand is
        /// changed.
        /// </summary>
        public BitSet And(BitSet value)
        {
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            if (this.Count != value.Count)
            {
                throw new ArgumentException();
            }

            BitSet result = new BitSet(this.count);
            int arrayLength = GetArrayLength(this.count, BitsPerInt32);

            for (int i = 0; i < arrayLength; i++)
            {
                result.dataArray[i] = this.dataArray[i] & value.dataArray[i];
            }

            result.version++;

            return result;
        }


        public BitSet Or(byte[] value)
        {
            return this.Or(new BitSet(value));
        }

        public BitSet Or(BitSet value)
        {
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            if (this.Count != value.Count)
            {
                throw new ArgumentException();
            }

            BitSet result = new BitSet(this.count);
            int arrayLength = GetArrayLength(this.count, BitsPerInt32);

            for (int i = 0; i < arrayLength; i++)
            {
                result.dataArray[i] = this.dataArray[i] | value.dataArray[i];
            }

            result.version++;

            return result;
        }

        public BitSet Xor(byte[] value)
        {
            return this.Xor(new BitSet(value));
        }

        public BitSet Xor(BitSet value)
        {
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }

            if (this.Count != value.Count)
            {
                throw new ArgumentException();
            }

            BitSet result = new BitSet(this.count);
            int arrayLength = GetArrayLength(this.count, BitsPerInt32);

            for (int i = 0; i < arrayLength; i++)
            {
                result.dataArray[i] = this.dataArray[i] ^ value.dataArray[i];
            }

            result.version++;

            return result;
        }

        /// <summary>
        /// The padding bits after count become ones in the result.
        /// </summary>
        public BitSet Not()
        {
            BitSet result = new BitSet(this.count);
            int arrayLength = GetArrayLength(this.count, BitsPerInt32);

            for (int i = 0; i < arrayLength; i++)
            {
                result.dataArray[i] = ~this.dataArray[i];
            }

            result.version++;

            return result;
        }

        /// <summary>
        /// Moves bits toward index 0 and fills with zeros from the end. For count 40 the first uint
        /// taken is the second one, then each word moves left by 8 and carries its top 8 bits into
        /// the word before it.
        /// </summary>
        public BitSet ShiftLeft(int count)
        {
            BitSet result = new BitSet(this.Count, 0);
            int newPosition = 0;
            int bitPosition = count / BitsPerInt32;
            int newBit = count - (BitsPerInt32 * bitPosition);
            int iterations = GetArrayLength(this.count, BitsPerInt32);

            while (bitPosition < iterations)
            {
                result.dataArray[newPosition] = this.dataArray[bitPosition];
                if (bitPosition == iterations - 1 && this.count % BitsPerInt32 != 0)
                {
                    result.dataArray[newPosition] &= uint.MaxValue << (iterations * BitsPerInt32) - this.count;
                }

                newPosition++;
                bitPosition++;
            }

            int shiftDown = BitsPerInt32 - newBit;
            if (newBit > 0)
            {
                for (int i = 0; i < iterations; i++)
                {
                    // Keeps the top newBit bits of this word to carry into the word before it.
                    uint tmp = (result.dataArray[i] & (uint.MaxValue << shiftDown)) >> shiftDown;
                    result.dataArray[i] = result.dataArray[i] << newBit;
                    if (i > 0)
                    {
                        result.dataArray[i - 1] = result.dataArray[i - 1] | tmp;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Moves bits toward higher indexes and fills with zeros at the front. Bits moved past the
        /// last uint are dropped.
        /// </summary>
        public BitSet ShiftRight(int count)
        {
            BitSet result = new BitSet(this.Count, 0);
            int iterations = GetArrayLength(this.count, BitsPerInt32);
            int newPosition = count / BitsPerInt32;
            int bitPosition = 0;
            int newBit = count - (BitsPerInt32 * newPosition);

            while (newPosition < iterations)
            {
                result.dataArray[newPosition] = this.dataArray[bitPosition];
                newPosition++;
                bitPosition++;
            }

            int shiftDown = BitsPerInt32 - newBit;
            if (newBit > 0)
            {
                for (int i = iterations - 1; i >= 0; i--)
                {
                    // Keeps the low newBit bits of this word to carry into the next word.
                    uint tmp = (result.dataArray[i] & (uint.MaxValue >> shiftDown)) << shiftDown;
                    result.dataArray[i] = result.dataArray[i] >> newBit;
                    if (i < result.dataArray.Length - 1)
                    {
                        result.dataArray[i + 1] = result.dataArray[i + 1] | tmp;
                    }
                }
            }

            return result;
        }

        public Bit Get(int index)
        {
            if (index < 0 || index >= this.Count)
            {
                throw new ArgumentOutOfRangeException("index");
            }

            // Shifts the wanted bit down to position 0; index 0 is the most significant bit of the
            // first uint.
            if (((this.dataArray[index / BitsPerInt32] >> (BitsPerInt32 - index % BitsPerInt32 - 1)) & 1) == 0)
            {
                return Bit.Zero;
            }
            else
            {
                return Bit.One;
            }
        }

        public void Set(int index, int count, byte[] valueSource, int valueIndex)
        {
            this.Set(index, count, new BitSet(valueSource), valueIndex);
        }

        /// <summary>
        /// Copies count bits starting at valueIndex in valueSource into this set starting at index,
        /// one bit at a time.
        /// </summary>
        public void Set(int index, int count, BitSet valueSource, int valueIndex)
        {
            if (valueIndex + count > valueSource.Count)
            {
                throw new ArgumentException();
            }

            if (index + count > this.Count)
            {
                throw new ArgumentException();
            }

            for (int i = 0; i < count; i++)
            {
                this.Set(index + i, valueSource[valueIndex + i]);
            }
        }

        public void Set(int index, int count, bool value)
        {
            if (index + count > this.Count)
            {
                throw new ArgumentException();
            }

            Bit bitValue = value ? Bit.One : Bit.Zero;

            for (int i = 0; i < count; i++)
            {
                this.Set(index + i, bitValue);
            }
        }

        public void Set(int index, Bit value)
        {
            if (index < 0 || index >= this.Count)
            {
                throw new ArgumentOutOfRangeException("index");
            }

            int dataIndex = index / BitsPerInt32;
            int bitNumber = index % BitsPerInt32;
            uint bitMask = (uint)(1 << (BitsPerInt32 - bitNumber - 1));

            // Compares by reference, which works because Bit has only the two shared instances.
            if (ReferenceEquals(value, Bit.One))
            {
                this.dataArray[dataIndex] |= bitMask;
            }
            else
            {
                this.dataArray[dataIndex] &= ~bitMask;
            }

            this.version++;
        }

        public IEnumerator<Bit> GetEnumerator()
        {
            int enumVersion = version;
            for (int i = 0; i < this.Count; i++)
            {
                if (enumVersion != version)
                {
                    throw new InvalidOperationException();
                }

                yield return this.Get(i);
            }
        }

        /// <summary>Returns an enumerator that iterates through a collection.</summary>
        /// <returns>An <see cref="T:System.Collections.IEnumerator" /> object that can be used to iterate through the collection.</returns>
        /// <filterpriority>2</filterpriority>
        IEnumerator IEnumerable.GetEnumerator()
        {
            int enumVersion = version;
            for (int i = 0; i < Count; i++)
            {
                if (enumVersion != version)
                {
                    throw new InvalidOperationException();
                }

                yield return Get(i);
            }
        }

        /// <summary>
        /// Writes bits most significant first into each byte, clearing the bits that are zero, so
        /// earlier contents of the bytes are overwritten.
        /// </summary>
        private static void CopyTo(BitSet source, int sourceIndex, byte[] destination, int destinationIndex, int bitCount)
        {
            if (source.Count + sourceIndex < bitCount)
            {
                throw new ArgumentOutOfRangeException("bitCount");
            }

            if (destination.Length * 8 + destinationIndex < bitCount)
            {
                throw new ArgumentOutOfRangeException("bitCount");
            }

            if (sourceIndex != 0)
            {
                throw new NotImplementedException();
            }

            if (destinationIndex != 0)
            {
                throw new NotImplementedException();
            }

            int j = 0;

            for (int i = 0; i < bitCount; i++)
            {
                if (source[i] == true)
                {
                    byte mask = (byte)(1 << (BitsPerByte - 1) - j);
                    destination[destinationIndex] |= mask;
                }
                else
                {
                    byte mask = (byte)(255 ^ (1 << (BitsPerByte - 1) - j));
                    destination[destinationIndex] &= mask;
                }

                j++;
                if (j == 8)
                {
                    destinationIndex++;
                    j = 0;
                }
            }
        }

        public void CopyTo(byte[] destination, int bitCount)
        {
            CopyTo(this, 0, destination, 0, bitCount);
        }

        private void CopyTo(Array array, int index, int count)
        {
            if (array == null)
            {
                throw new ArgumentNullException("array");
            }

            if (index < 0)
            {
                throw new ArgumentOutOfRangeException("index");
            }

            if (array.Rank != 1)
            {
                throw new ArgumentException();
            }

            if (array is byte[])
            {
                // For byte arrays count is taken as a byte count and turned into bits.
                CopyTo(this, 0, array as byte[], index, count * BitsPerByte);
                return;
            }

            if (array is bool[])
            {
                if (array.Length - index < count)
                {
                    throw new ArgumentException();
                }

                bool[] boolArray = (bool[])array;
                int i = 0;
                foreach (Bit value in this.Take(count))
                {
                    boolArray[i] = value;
                    i++;
                }

                return;
            }

            if (array is object[])
            {
                object[] objectArray = (object[])array;
                int j = index;
                foreach (Bit value in this)
                {
                    objectArray[j] = value;
                    j++;
                }

                return;
            }

            // For other array types count is passed to Buffer.BlockCopy, which reads it as a
            // number of bytes.
            Buffer.BlockCopy(dataArray, 0, array, index, count);
        }

        void ICollection.CopyTo(Array array, int index)
        {
            this.CopyTo(array, index, array.Length);
        }

        #region ICollection Members

        /// <summary>Gets a value indicating whether access to the <see cref="T:System.Collections.ICollection" /> is synchronized (thread safe).</summary>
        /// <returns>true if access to the <see cref="T:System.Collections.ICollection" /> is synchronized (thread safe); otherwise, false.</returns>
        /// <filterpriority>2</filterpriority>
        public bool IsSynchronized
        {
            get { return false; }
        }

        private object syncRoot = new object();

        public object SyncRoot
        {
            get { return syncRoot; }
        }

        #endregion

        #region ICloneable Members

        public object Clone()
        {
            return new BitSet(this);
        }

        #endregion

        /// <summary>
        /// Rounds up the division: n = 33 with div = 32 gives 2, and 0 or less gives 0.
        /// </summary>
        private static int GetArrayLength(int n, int div)
        {
            return (n <= 0) ? 0 : ((n - 1) / div + 1);
        }

        public override string ToString()
        {
            return this.ToString(BitFormat.Bytes);
        }

        public enum BitFormat
        {
            Bytes,
            Bits
        }

        public string ToString(BitFormat format)
        {
            if (format == BitFormat.Bytes)
            {
                // Bytes format shows each uint as 8 hex digits; the last uint masks out bits past
                // count.
                StringBuilder result = new StringBuilder((this.dataArray.Length * 8) + 2);
                result.Append("0x");
                int trimmedBits = (this.dataArray.Length * BitsPerInt32) - this.count;
                for (int i = 0; i < this.dataArray.Length; i++)
                {
                    if (i + 1 < this.dataArray.Length)
                    {
                        result.AppendFormat("{0:X8} ", this.dataArray[i]);
                    }
                    else
                    {
                        uint mask = 0;
                        for (int j = 0; j < trimmedBits; j++)
                        {
                            mask |= (uint)(1 << j);
                        }

                        result.AppendFormat("{0:X8}", dataArray[i] & ~mask);
                    }
                }

                return result.ToString();
            }

            if (format == BitFormat.Bits)
            {
                StringBuilder sb = new StringBuilder();

                foreach (Bit bit in this)
                {
                    sb.AppendFormat("{0}", (int)bit);
                }

                return sb.ToString();
            }

            throw new NotSupportedException();
        }

        #region IEquatable<BitSet> Members

        public bool Equals(BitSet other)
        {
            if (other == null)
            {
                return false;
            }

            if (other.count != this.count)
            {
                return false;
            }

            for (int i = 0; i < this.count; i++)
            {
                // Compared by reference, since Get only returns the two shared instances.
                if (!ReferenceEquals(other.Get(i), this.Get(i)))
                {
                    return false;
                }
            }

            return true;
        }

        #endregion

        public override bool Equals(object obj)
        {
            if (obj is BitSet)
            {
                return this.Equals(obj as BitSet);
            }

            return base.Equals(obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                int hash = this.count;
                for (int i = 0; i < this.count; i++)
                {
                    hash = (hash * 31) + (ReferenceEquals(this.Get(i), Bit.One) ? 1 : 0);
                }

                return hash;
            }
        }
    }
}
