using System;
using System.Collections.Generic;

namespace TorriBex.Cryptography {


public class FastCRC : CRC
{
    // Holds pre-computed results for all 256 byte values
    ulong[] table
    {
        get {
            return tables[this.Key];
        }
    }
    static Dictionary<ulong, ulong[]> tables = new Dictionary<ulong, ulong[]>();

    public FastCRC()
    {
        InitTable(this.Key);
    }

    public FastCRC(ulong key)
        : base(key)
    {
        InitTable(this.Key);
    }

    public override void PutByte(byte dataByte)
    {
        int bits = 8;
        
        ulong i = Register >> (bits - 1) * 8;
        i ^= dataByte;

        Register = (Register << bits) ^ table[i];
    }

    /// <summary>
    /// Computes the pre-computed values for CRC64
    /// </summary>
    /// <param name="key"></param>
    static void InitTable(ulong key)
    {
        if (key == 0)
        {
            throw new ArgumentOutOfRangeException();
        }
        // Under the lock, and the table filled before it is added: threads that build their first
        // RalleTix2 parser or writer at once must not both add the key, nor read a half-filled table.
        lock (tables)
        {
            if (tables.ContainsKey(key))
            {
                return;
            }

            var table = new ulong[256];

            // compute 64 bit CRC for all 256 values for byte
            for (int i = 0; i < 256; i++)
            {
                int bits = 8;
                ulong crc = (ulong)i << (bits - 1) * 8;
                for (int j = 0; j < bits; j++)
                {
                    bool bit = ((crc & 0x8000000000000000) != 0);
                    crc <<= 1;
                    if (bit)
                        crc ^= key;
                }
                table[i] = crc;
            }
            tables[key] = table;
        }
    }
}

}
