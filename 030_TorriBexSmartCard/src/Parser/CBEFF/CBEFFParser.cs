using System;
using System.IO;
using TorriBex.SmartCard.Parser.FASCN;

namespace TorriBex.SmartCard.Parser.CBEFF
{
    /// <summary>
    /// Parses CBEFF data
    /// </summary>
    public class CBEFFParser
    {
        /// <summary>
        /// Parse a CBEFF buffer into a strongly typed CBEFF object
        /// </summary>
        /// <param name="buffer"></param>
        /// <returns></returns>
        public static CBEFF Parse(byte[] buffer)
        {
            // The stream is disposed when Parse returns, so the CBEFF object must take everything
            // it needs while it is being constructed.
            using (MemoryStream ms = new MemoryStream(buffer))
            {
                CBEFF header = new CBEFF(ms);
                return header;
            }
        }

        /// <summary>
        /// Converts a Tag-Length-Value (Type-Length-Value) buffer to a strongly typed structure
        /// </summary>
        /// <typeparam name="T">A structure defining the data.</typeparam>
        /// <param name="rawData">buffer containing the data</param>
        /// <param name="position">position in the buffer the data begins</param>
        /// <returns>a strongly typed structure that defines the data</returns>
        public static T RawDeserialize<T>(byte[] rawData, int position)
        {
            // T needs a marshalable layout, because SizeOf throws for types without one.
            int rawsize = System.Runtime.InteropServices.Marshal.SizeOf(typeof(T));
            if (rawsize > rawData.Length)
            {
                // A buffer shorter than T yields default(T): null for a class, zeros for a struct.
                return default(T);
            }
            IntPtr buffer = System.Runtime.InteropServices.Marshal.AllocHGlobal(rawsize);
            System.Runtime.InteropServices.Marshal.Copy(rawData, position, buffer, rawsize);
            T retobj = (T)System.Runtime.InteropServices.Marshal.PtrToStructure(buffer, typeof(T));
            System.Runtime.InteropServices.Marshal.FreeHGlobal(buffer);
            return retobj;
        }
    }
}
