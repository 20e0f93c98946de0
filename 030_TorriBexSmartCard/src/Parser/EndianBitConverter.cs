using System;

namespace TorriBex.SmartCard.Parser
{
    /// <summary>
    /// Defines an endian bit converter
    /// </summary>
    public class EndianBitConverter
    {
        /// <summary>
        /// True when the requested byte order differs from the machine's, so the bytes must be
        /// reversed before BitConverter reads them.
        /// </summary>
        private bool swap;

        private EndianBitConverter(bool swapBytes)
        {
            swap = swapBytes;
        }

        /// <summary>
        /// Obtain a EndianBitConverter for big endian conversions.
        /// </summary>
        public static EndianBitConverter FromBigEndian
        {

            // A new instance is created on every access.
            get
            {
                if (BitConverter.IsLittleEndian)
                {
                    return new EndianBitConverter(true);
                }
                return new EndianBitConverter(false);
            }
        }
        /// <summary>
        /// Obtain an EndianBitConverter for little-endian conversions
        /// </summary>
        public static EndianBitConverter FromLittleEndian
        {
            get
            {
                if (BitConverter.IsLittleEndian)
                {
                    return new EndianBitConverter(false);
                }
                return new EndianBitConverter(true);
            }
        }

        /// <summary>
        /// Flip the byte order and convert big to little
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public short ToInt16(byte[] data)
        {
            byte[] swapped;
            if (swap)
            {
                // The array is cloned so the caller's array is not reversed in place. Only bytes 0
                // and 1 are swapped: 01 2C read big-endian on a little-endian machine becomes 2C
                // 01, giving 300.
                swapped = (byte[])data.Clone();
                Array.Reverse(swapped, 0, 2);
            }
            else
            {
                // Without a swap the caller's array is read as it is, and bytes past the value's
                // width are ignored.
                swapped = data;
            }

            return BitConverter.ToInt16(swapped, 0);
        }

        /// <summary>
        /// Flip the byte order of the array and convert big to little
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public int ToInt32(byte[] data)
        {
            byte[] swapped;
            if (swap)
            {
                // Cloned for the same reason. Only bytes 0 to 3 are reversed, so 00 00 01 2C gives
                // 300.
                swapped = (byte[])data.Clone();
                Array.Reverse(swapped, 0, 4);
            }
            else
            {
                swapped = data;
            }

            return BitConverter.ToInt32(swapped, 0);
        }

        /// <summary>
        /// Flip the byte order and convert big to little
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public ushort ToUInt16(byte[] data)
        {
            byte[] swapped;
            if (swap)
            {
                swapped = (byte[])data.Clone();
                Array.Reverse(swapped, 0, 2);
            }
            else
            {
                swapped = data;
            }

            return BitConverter.ToUInt16(swapped, 0);
        }

        /// <summary>
        /// Flip the byte order of the array and convert big to little
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public uint ToUInt32(byte[] data)
        {
            byte[] swapped;
            if (swap)
            {
                swapped = (byte[])data.Clone();
                Array.Reverse(swapped, 0, 4);
            }
            else
            {
                swapped = data;
            }

            return BitConverter.ToUInt32(swapped, 0);
        }
    }
}
