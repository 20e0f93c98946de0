using System;
using System.Collections.Generic;
using System.Linq;
using TorriBex.Utility;
using TorriBex.Properties;
using System.Globalization;

namespace TorriBex.Net
{
    /// <summary>
    /// Represents adapter MAC address
    /// </summary>
    public struct MacAddress : IEquatable<MacAddress>, IComparable<MacAddress>, IComparable
    {
        /// <summary>
        /// The default struct: all six bytes zero and no cached array.
        /// </summary>
        static MacAddress empty = new MacAddress();

        /// <summary>
        /// Gets the empty mac address.
        /// </summary>
        public static MacAddress Empty
        {
            get
            {
                return empty;
            }
        }

        /// <summary>
        /// Gets the default MAC address of Ethernet adapters.
        /// </summary>
        public static MacAddress Default
        {
            get
            {
                // Queries the adapters on every access and can throw if that fails; with no
                // Ethernet adapter, FirstOrDefault returns the all-zero address, equal to Empty.
                return NetworkAdapters.GetAdapterInfo().Where(x => x.Type == AdapterType.Ethernet).Select(x => x.Address).FirstOrDefault();
            }
        }

        /// <summary>
        /// Initializes a new instance of <see cref="MacAddress"/> structure.
        /// </summary>
        /// <param name="data">MAC address raw data.</param>
        public MacAddress(byte[] data)
            : this()
        {
            // Arrays longer than six bytes are accepted and only the first six are used, e.g. the
            // 8-byte native buffer; a null array throws NullReferenceException.
            if (data.Length < 6)
                throw new ArgumentException(Resource.DataNotValidMACAddressException);

            this.byte0 = data[0];
            this.byte1 = data[1];
            this.byte2 = data[2];
            this.byte3 = data[3];
            this.byte4 = data[4];
            this.byte5 = data[5];
        }

        /// <summary>
        /// Initializes a new instance of <see cref="MacAddress"/> structure.
        /// </summary>
        /// <param name="data">Must be a hex string which accept the following formats:
        /// 000D56F8B641,
        /// 00:0D:56:F8:B6:41,
        /// 00-0D-56-F8-B6-41,
        /// 000D.56F8.B641,
        /// </param>
        public MacAddress(string data)
            : this()
        {
            // 17 is the longest accepted form, "00:0D:56:F8:B6:41". Each separator kind is removed
            // only while more than 12 characters remain, so "000D.56F8.B641" ends at 12.
            if (data.Length > 17)
                throw new ArgumentException(Resource.DataNotValidMACAddressException);

            if (data.Length > 12)
                data = data.Replace(":", string.Empty);
            if (data.Length > 12)
                data = data.Replace(".", string.Empty);
            if (data.Length > 12)
                data = data.Replace("-", string.Empty);

            if (data.Length != 12)
                throw new ArgumentException(Resource.DataNotValidMACAddressException);

            byte[] dataBytes = HexExtensions.FromHexString(data);

            this.byte0 = dataBytes[0];
            this.byte1 = dataBytes[1];
            this.byte2 = dataBytes[2];
            this.byte3 = dataBytes[3];
            this.byte4 = dataBytes[4];
            this.byte5 = dataBytes[5];
        }

        byte byte0, byte1, byte2, byte3, byte4, byte5;
        byte[] byteArray;

        /// <summary>
        /// MAC address size, 6 bytes.
        /// </summary>
        public int Length
        {
            get
            {
                return 6;
            }
        }

        /// <summary>
        /// Gets if MAC address has universally administered value.
        /// </summary>
        public bool IsUniversallyAdministered
        {
            get
            {
                // Bit 0x02 of the first octet marks a locally administered address;
                // 02:00:00:00:00:01 is local, 00:0D:56:F8:B6:41 universal.
                return !((byte0 & 0x02) == 0x02);
            }
        }

        /// <summary>
        /// Gets if MAC address is multicast.
        /// </summary>
        public bool IsMulticast
        {
            get
            {
                // Bit 0x01 of the first octet marks a group address; 01:00:5E:00:00:01 and the
                // broadcast FF:FF:FF:FF:FF:FF both count.
                return (byte0 & 0x01) == 0x01;
            }
        }

        /// <summary>
        /// Gets the value of certain byte.
        /// </summary>
        /// <param name="index">Byte index.</param>
        /// <returns>The value of certain byte.</returns>
        public byte this[int index]
        {
            get
            {
                // Only indices 0 to 5 are valid; any other index throws.
                switch (index)
                {
                    case 0:
                        return byte0;
                    case 1:
                        return byte1;
                    case 2:
                        return byte2;
                    case 3:
                        return byte3;
                    case 4:
                        return byte4;
                    case 5:
                        return byte5;
                    default:
                        throw new IndexOutOfRangeException();
                }
            }
        }

        /// <summary>
        /// Explicitly converts a raw data to <see cref="MacAddress"/> structure.
        /// </summary>
        /// <param name="data">Raw data.</param>
        /// <returns>A <see cref="MacAddress"/> structure.</returns>
        public static explicit operator MacAddress(byte[] data)
        {
            return new MacAddress(data);
        }

        /// <summary>
        /// Implicitly converts <see cref="MacAddress"/> structure to a raw data.
        /// </summary>
        /// <param name="mac">MAC address to convert.</param>
        /// <returns>Raw buffer.</returns>
        public static implicit operator byte[](MacAddress mac)
        {
            if (mac.byteArray == null)
                mac.byteArray = new byte[] { mac.byte0, mac.byte1, mac.byte2, mac.byte3, mac.byte4, mac.byte5 };

            return mac.byteArray;
        }

        /// <summary>
        /// Converts <see cref="MacAddress"/> structure to a string containing MAC address.
        /// </summary>
        /// <param name="mac">MAC address to convert.</param>
        /// <returns>A string representation of MAC address that is suitable for displaying.</returns>
        public static implicit operator string(MacAddress mac)
        {
            return mac.ToString();
        }

        /// <summary>
        /// Gets a string representation of <see cref="MacAddress"/> structure.
        /// </summary>
        /// <returns>A string representation of MAC address that is suitable for displaying.</returns>
        public override string ToString()
        {
            // Always uppercase and colon-separated, e.g. "00:0D:56:F8:B6:41"; GetHashCode and the
            // empty-address check in NetworkAdapters rely on this exact text.
            return string.Format("{0:X2}:{1:X2}:{2:X2}:{3:X2}:{4:X2}:{5:X2}",
                byte0, byte1, byte2, byte3, byte4, byte5);
        }

        /// <summary>
        /// Parses a <see cref="MacAddress"/> from a string, formated as 003056EB0CC5 or 00-30-56-EB-0C-C5.
        /// </summary>
        /// <param name="value">Raw data.</param>
        /// <returns>If all goes well, a <see cref="MacAddress"/> structure.</returns>
        /// <exception cref="InvalidOperationException">If the raw buffer is not convertable to a valid MAC address.</exception>
        public static MacAddress Parse(string value)
        {
            MacAddress macAddress;
            // A failed parse throws InvalidOperationException, not FormatException.
            if (!TryParse(value, out macAddress))
                throw new InvalidOperationException();

            return macAddress;
        }

        /// <summary>
        /// Parses a <see cref="MacAddress"/> from a single of bytes.
        /// </summary>
        /// <param name="value">Raw data.</param>
        /// <returns>If all goes well, a <see cref="MacAddress"/> structure.</returns>
        /// <exception cref="InvalidOperationException">If the raw buffer is not convertable to a valid MAC address.</exception>
        public static MacAddress Parse(byte[] value)
        {
            return Parse(value, 0);
        }

        /// <summary>
        /// Parses a <see cref="MacAddress"/> from a single of bytes.
        /// </summary>
        /// <param name="value">Raw data.</param>
        /// <param name="start">The start position.</param>
        /// <returns>If all goes well, a <see cref="MacAddress"/> structure.</returns>
        /// <exception cref="InvalidOperationException">If the raw buffer is not convertable to a valid MAC address.</exception>
        public static MacAddress Parse(byte[] value, int start)
        {
            MacAddress macAddress;
            if (!TryParse(value, start, out macAddress))
                throw new InvalidOperationException();

            return macAddress;
        }

        /// <summary>
        /// Tries to parse a <see cref="MacAddress"/> from a string, formated as 003056EB0CC5 or 00-30-56-EB-0C-C5.
        /// </summary>
        /// <param name="value">Raw data.</param>
        /// <param name="macAddress">When this method returns, contains <see cref="MacAddress"/> equivalent of <paramref name="value"/>
        /// if the conversion succeed; otherwise contains empty <see cref="MacAddress"/>.</param>
        /// <returns>True if the raw data could successfully be parsed; otherwise false.</returns>
        public static bool TryParse(string value, out MacAddress macAddress)
        {
            try
            {
                // A null value throws here and is caught below, giving false.
                value = value.Trim();

                // Separators are stripped only from inputs of 17 or more characters, so
                // "00-30-56-EB-0C-C5" works but the 14-character form "000D.56F8.B641" fails the
                // length check.
                if (value.Length >= 17)
                {
                    value = value.Replace(":", string.Empty);
                    value = value.Replace(".", string.Empty);
                    value = value.Replace("-", string.Empty);
                }

                // Trailing zeros beyond 12 characters are dropped: "003056EB0CC500" becomes
                // "003056EB0CC5".
                while (value.Length > 12 && value[value.Length - 1] == '0')
                    value = value.Remove(value.Length - 1, 1);

                // On every failure path the out value is the all-zero address, equal to Empty.
                if (value.Length != 12)
                {
                    byte[] buffer5 = new byte[6];
                    macAddress = new MacAddress(buffer5);
                    return false;
                }

                byte[] buffer = new byte[6];

                for (int i = 0; i < value.Length / 2; i++)
                {
                    string substr = value.Substring(i * 2, 2);
                    // Non-hex digits make byte.Parse throw; the catch turns that into false.
                    buffer[i] = byte.Parse(substr, NumberStyles.HexNumber);
                }

                macAddress = new MacAddress(buffer);
                return true;
            }
            catch
            {
                byte[] buffer = new byte[6];
                macAddress = new MacAddress(buffer);
                return false;
            }
        }

        /// <summary>
        /// Tries to parse a <see cref="MacAddress"/> from a single of bytes.
        /// </summary>
        /// <param name="value">Raw data.</param>
        /// <param name="macAddress">When this method returns, contains <see cref="MacAddress"/> equivalent of <paramref name="value"/>
        /// if the conversion succeed; otherwise contains empty <see cref="MacAddress"/>.</param>
        /// <returns>True if the raw data could successfully be parsed; otherwise false.</returns>
        public static bool TryParse(byte[] value, out MacAddress macAddress)
        {
            return TryParse(value, 0, out macAddress);
        }

        /// <summary>
        /// Tries to parse a <see cref="MacAddress"/> from a single of bytes.
        /// </summary>
        /// <param name="value">Raw data.</param>
        /// <param name="start">The start position.</param>
        /// <param name="macAddress">When this method returns, contains <see cref="MacAddress"/> equivalent of <paramref name="value"/>
        /// if the conversion succeed; otherwise contains empty <see cref="MacAddress"/>.</param>
        /// <returns>True if the raw data could successfully be parsed; otherwise false.</returns>
        public static bool TryParse(byte[] value, int start, out MacAddress macAddress)
        {
            try
            {
                // Only the total length is checked, not six bytes after start; a start too near
                // the end, or a negative one, makes Array.Copy throw, which is caught and gives
                // false.
                if (value.Length >= 6)
                {
                    byte[] buffer = new byte[6];
                    Array.Copy(value, start, buffer, 0, 6);
                    macAddress = new MacAddress(buffer);
                    return true;
                }

                byte[] nonValidBuffer = new byte[6];
                macAddress = new MacAddress(nonValidBuffer);
                return false;
            }
            catch
            {
                byte[] nonValidBuffer = new byte[6];
                macAddress = new MacAddress(nonValidBuffer);
                return false;
            }
        }

        /// <summary>
        /// Performs binary comparison between two <see cref="MacAddress"/>es.
        /// </summary>
        /// <param name="other">The addtess to compare with.</param>
        /// <returns>Zero if both are equal, a non-zero value otherwise.</returns>
        public int CompareTo(MacAddress other)
        {
            // Length is always 6, so this first step is always zero and ordering is byte by byte
            // from byte0: 00:FF:FF:FF:FF:FF sorts before 01:00:00:00:00:00.
            int result = this.Length.CompareTo(other.Length);

            for (int i = 0; result == 0 && (i < this.Length); i++)
                result = this[i].CompareTo(other[i]);
            return result;
        }

        /// <summary>
        /// Gets a raw hash from <see cref="MacAddress"/> object.
        /// </summary>
        /// <param name="obj">MacAddress to get a hash from.</param>
        /// <returns>Hash value.</returns>
        public int GetHashCode(MacAddress obj)
        {
            return obj.GetHashCode();
        }

        /// <summary>
        /// Gets a raw hash from <see cref="MacAddress"/> object.
        /// </summary>
        /// <param name="obj">MacAddress to get a hash from.</param>
        /// <returns>Hash value.</returns>
        public int GetHashCode(object obj)
        {
            // A null obj throws NullReferenceException.
            if (obj is MacAddress)
                return GetHashCode((MacAddress)obj);
            
            return obj.GetHashCode();
        }

        /// <summary>
        /// Gets a hash code of current object.
        /// </summary>
        public override int GetHashCode()
        {
            // The hash comes from the string form, so equal bytes always give equal hashes,
            // consistent with Equals.
            return ((string)this).GetHashCode();
        }

        /// <summary>
        /// Performs binary comparison between two <see cref="MacAddress"/>es.
        /// </summary>
        /// <param name="x"><see cref="MacAddress"/> to compare with.</param>
        /// <param name="y"><see cref="MacAddress"/> to compare with.</param>
        /// <returns>True if both addresses are equal; otherwise false.</returns>
        public bool Equals(MacAddress x, MacAddress y)
        {
            // Compares x and y only; the instance it is called on plays no part.
            return x.CompareTo(y) == 0;
        }

        /// <summary>
        /// Performs binary comparison between two <see cref="MacAddress"/>es.
        /// </summary>
        /// <param name="other"><see cref="MacAddress"/> to compare with.</param>
        /// <returns>True if both addresses are equal; otherwise false.</returns>
        public bool Equals(MacAddress other)
        {
            return CompareTo(other) == 0;
        }

        /// <summary>
        /// Determines whether the current <see cref="MacAddress"/> is equal to the specified object.
        /// </summary>
        /// <param name="obj">Object to compare with.</param>
        /// <returns>True if both addresses are equal; otherwise false.</returns>
        public override bool Equals(object obj)
        {
            // Only a boxed MacAddress can be equal; a string or byte array with the same value is
            // not.
            return (obj is MacAddress) && (Equals((MacAddress)obj));
        }

        /// <summary>
        /// Compares the addresses in the the current object with those in another object and indicates
        /// whether the addresses are the same.
        /// </summary>
        /// <param name="obj">Object to compare with.</param>
        /// <returns>A 32-bit signed integer that indicates whether the addresses are the same.</returns>
        public int CompareTo(object obj)
        {
            if (obj is MacAddress)
                return this.CompareTo((MacAddress)obj);
            // Any other object, null included, makes this instance sort first.
            return -1;
        }
    }
}
