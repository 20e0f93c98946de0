/*
 * Abstract base for checksums fed one byte at a time: subclasses implement PutByte to update
 * Register, both PutBytes overloads simply loop over it, and Done returns the accumulated value
 * and resets Register to 0 so the instance can start again. Key holds the value given at
 * construction, 0x04C11DB7 by default.
 */
namespace TorriBex.Cryptography
{
    using System;
    using System.Collections.Generic;

    public abstract class CRC
    {   
        public CRC() : this(0x04C11DB7) 
        {
        }

        public CRC(ulong key)
        {
            this.Register = 0;
            this.Key = key;
        }

        protected ulong Register
        { get; set; }

        public ulong Key
        { get; protected set; }

        public ulong Done()
        {
            ulong ret = this.Register;
            this.Register = 0;

            return ret;
        }

        public void PutBytes(IEnumerable<byte> bytes)
        {
            foreach (byte value in bytes)
            {
                this.PutByte(value);
            }
        }

        public void PutBytes(byte[] bytes, int start, int count)
        {
            // The range is checked before any byte is fed, so a range running past the array end
            // leaves Register untouched.
            if (bytes.Length < (start + count))
            {
                throw new ArgumentOutOfRangeException();    
            }
            else
            {
                for (int i = start; i < start + count; i++)
                {
                    this.PutByte(bytes[i]);
                }
            }
        }

        public abstract void PutByte(byte dataByte);

        
    }
}
