using TorriBex.Utility;
using System;

namespace TorriBex.Wiegand
{
    public class WiegandEventArgs : EventArgs
    {
        /// <summary>
        /// bitCount gives how many bits of data are valid, separately from the length of the array.
        /// </summary>
        public WiegandEventArgs(byte[] data, uint bitCount)
        {
            this.Wiegand = data;
            this.BitCount = bitCount;
        }

        public byte[] Wiegand { get; private set; }
        public uint BitCount { get; set; }
    }
}
