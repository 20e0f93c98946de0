using TorriBex.Utility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TorriBex.Wiegand
{
    /// <summary>
    /// Builds a credential in a buffer of 256 bits; each Encode call overwrites only the bits it
    /// targets.
    /// </summary>
    public class WiegandEncoder
    {
        public const int MaxBitLength = 256;
        public const int SizeOfByte = 8;

        private BitSet bits;
        private BitOrder bitOrder;

        public WiegandEncoder() : this(BitOrder.MSBFirst)
        {
        }

        public WiegandEncoder(BitOrder bitOrder)
        {
            this.bits = new BitSet(MaxBitLength);
            this.bitOrder = bitOrder;
        }

        public Bit this[int index]
        {
            get { return this.bits[index]; }
            set { this.bits[index] = value; }
        }

        public void Encode(UInt64 data, Int32 destinationOffset, Int32 bitLength, BitOrder order)
        {
            // Stores the value big-endian, so its 64 bits run most significant first. A 26-bit
            // field then skips the first 64 - 26 = 38 bits.
            byte[] bytes = BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder((long)data));
            this.Encode(bytes, 64 - bitLength, destinationOffset, bitLength, order);
        }

        public void Encode(UInt64 data, Int32 destinationOffset, Int32 bitLength)
        {
            this.Encode(data, destinationOffset, bitLength, this.bitOrder);
        }

        public void Encode(byte data, Int32 sourceOffset, Int32 destinationOffset, Int32 bitLength)
        {
            this.Encode(data, sourceOffset, destinationOffset, bitLength, this.bitOrder);
        }

        public void Encode(byte data, Int32 sourceOffset, Int32 destinationOffset, Int32 bitLength, BitOrder order)
        {
            this.Encode(new byte[] { data }, sourceOffset, destinationOffset, bitLength, order);
        }

        public void Encode(byte[] data, Int32 sourceOffset, Int32 destinationOffset, Int32 bitLength)
        {
            this.Encode(data, sourceOffset, destinationOffset, bitLength, this.bitOrder);
        }

        public void Encode(byte[] data, Int32 sourceOffset, Int32 destinationOffset, Int32 bitLength, BitOrder order)
        {
            BitSet valueSource = new BitSet(MaxBitLength);
            BitSet bitMask = new BitSet(MaxBitLength, true);

            // Missing or short data is padded with zero bytes to bitLength / 8 bytes, rounded
            // down.
            if (data == null)
            {
                data = new byte[bitLength / SizeOfByte];
                data.Initialize();
            }
            else if (data.Length < bitLength / SizeOfByte)
            {
                var validData = new byte[bitLength / 8];
                validData.Initialize();
                Array.Copy(data, validData, data.Length);
                data = validData;
            }

            if (order == BitOrder.LSBFirst)
            {
                data = data.ReverseBits();
                // After the bits are reversed, the offset is measured from the other end: 1 byte,
                // bitLength 4 and offset 0 give 8 - 4 = 4.
                sourceOffset = (data.Length * 8) - (bitLength + sourceOffset);
            }

            valueSource.Set(destinationOffset, bitLength, data, sourceOffset);
            bitMask.Set(destinationOffset, bitLength, false);
            // Clears the target range first, then ORs in the new bits so the other bits stay as
            // they are.
            this.bits = this.bits & bitMask;
            this.bits = this.bits | valueSource;
        }

        public BitSet Buffer
        {
            get { return this.bits; }
        }

        public byte[] GetByteArray()
        {
            // 32 bytes hold all 256 bits of the buffer.
            byte[] array = new byte[32];
            this.bits.CopyTo(array, this.bits.Count);
            return array;
        }
    }
}
