using System;
using System.Collections.Generic;
using log4net;

namespace Evsator.Commons.SmartCards
{
	public class Tlv
	{
		private readonly byte   tag;
		private readonly byte[] value;

		public byte Tag
		{
			get { return tag; }
		}

		public byte[] Value
		{
			get { return value; }
		}

		public Tlv(byte tag, byte[] value)
		{
			this.tag = tag;
			this.value = value;
		}
	}

	public class SimpleTlvParser : ITlvParser
	{
		private static readonly ILog logger = LogManager.GetLogger( typeof( SimpleTlvParser ) );

		/// <summary>
		/// Each buffer begins with a 2-byte length read by BitConverter, which is little-endian on
		/// Windows. The tag buffer holds tag and length pairs, and the value buffer holds the
		/// concatenated values in the same order.
		/// </summary>
		public List<Tlv> Parse(byte[] tBuff, byte[] vBuff)
		{
			var tlvs = new List<Tlv>();

			if ( tBuff.Length < 2 || vBuff.Length < 2 )
			{
				return tlvs;
			}

			// What's the size of the V buffer?
			uint vBuffLength = BitConverter.ToUInt16( vBuff, 0 );
			uint tBuffLength = BitConverter.ToUInt16( tBuff, 0 );

			logger.DebugFormat( "vBuffLength: {0}, tBuffLength: {1}", vBuffLength, tBuffLength );

			// The declared lengths count the whole buffer, 2-byte header included, and may not
			// exceed the bytes actually present.
			if ( vBuffLength > vBuff.Length || tBuffLength > tBuff.Length )
			{
				throw new ArgumentException(
					"The size defined in the headers exceeds the size of the buffers themselves." );
			}

			// The tag buffer should be an even number.
			if ( ( tBuffLength - 2 ) % 2 != 0 )
			{
				throw new ArgumentException( "Tag buffer does not appear to be valid." );
			}

			var i = ( uint )2;
			var j = ( uint )2;

			// The index advances three times per entry: after the tag, inside GetLengthHelper for
			// multibyte lengths, and in the loop header past the last length byte.
			for (; i < tBuffLength - 1; i++)
			{
				// Each tag is a single byte.
				var tag = tBuff[i++];

				// Determine the length of the value.
				var length = GetLengthHelper(tBuff, tBuffLength, (vBuffLength - j) - 1, ref i);

				// Make sure the value lies within the V buffer.
				if ( ( ulong )j + length > ( ulong )vBuff.Length )
				{
					throw new ArgumentException( "The value buffer is not valid." );
				}

				var data = new byte[length];

				Array.Copy(vBuff, j, data, 0, (int)length);
				j += length;

				tlvs.Add(new Tlv(tag, data));
			}

			return tlvs;
		}

		/// <summary>
		/// Returns an empty list for null. A 2-byte buffer whose second byte is 0 yields one tag
		/// with a null value.
		/// </summary>
		public List<Tlv> Parse(byte[] buffer)
		{
			var tlvs = new List<Tlv>();

			if ( buffer == null )
			{
				return tlvs;
			}

			if ( buffer.Length <= 2 )
			{
				if ( buffer.Length == 2 && buffer[ 1 ] == 0 )
				{
					tlvs.Add( new Tlv( buffer[ 0 ], null ) );
				}

				return tlvs;
			}

			var bufferLength = ( uint )buffer.Length;
			uint length = 0;

			// Skip the EE prefix if it exists.
			uint i = 0;

			// A leading 0xEE is a header. buffer[1] gives the header length, and parsing starts
			// just after it.
			if ( buffer[ i ] == 0xEE )
			{
				if ( bufferLength <= 4 )
				{
					throw new ArgumentException( "The buffer is not valid." );
				}

				i = ( uint )( buffer[ 1 ] + 2 );

				if ( i > bufferLength )
				{
					throw new ArgumentException( "The buffer is not valid." );
				}

				for ( var j = i - 1; j > 0; j-- )
				{
					length = ( length << 8 ) | buffer[ j ];
				}
			}

			// Parse TLVs starting from index i.
			while ( i < bufferLength - 1 )
			{
				// Each tag is a single byte.
				byte tag = buffer[ i++ ];

				// For the two-byte tags 0x7F and 0x5F only the second byte is kept as the tag, so
				// both forms collapse into one byte.
				if ( tag == 0x7F || tag == 0x5F )
				{
					tag = buffer[ i++ ];
				}

				// Figure out the length of this TLV.
				length = GetLengthHelper( buffer, bufferLength, ( bufferLength - i ) - 1, ref i );

				// GetLengthHelper leaves the index on the last length byte, so this step moves it
				// to the first value byte.
				i++;

				// Have we matched/exceeded the size of the buffer?
				if ( i + length > bufferLength )
				{
					throw new ArgumentException( "The buffer is not valid." );
				}

				var data = new byte[length];

				Array.Copy( buffer, i, data, 0, ( int )length );
				i += length;

				tlvs.Add( new Tlv( tag, data ) );
			}

			return tlvs;
		}

		/// <summary>
		/// location points at the first length byte on entry and at the last length byte consumed
		/// on return. This simple form accepts one byte, or 0xFF followed by two bytes.
		/// </summary>
		public virtual uint GetLengthHelper( byte[] buffer, uint bufLength, uint maxLength, ref uint location )
		{
			// Check to see if we are at or past the end of the buffer (which would be invalid).
			if ( bufLength <= location)
			{
				throw new ArgumentException("The location is at the end of the buffer");
			}

			// Values starting with FF are multibyte length indicators.
			if ( buffer[ location ] == 0xFF )
			{
				// Verify that there are 2 bytes left in the buffer.
				if ( bufLength <= location + 2 )
				{
					throw new ArgumentException("Invalid location for a length indicator");
				}

				// Jump regardless of whether this length is bogus or not.
				location = location + 2;

				// Perform masking to convert LSB/MSB
				uint length = ( uint )buffer[ location - 1 ] | ( ( uint )buffer[ location ] << 8 );

				// An invalid length, check the others.
				if ( length > maxLength + 3 )
				{
					length = ( uint )buffer[ location - 1 ] << 8 | buffer[ location ];
				}

				return length;
			}

			return buffer[ location ];
		}
	}

	public class BerTlvParser : SimpleTlvParser
	{
		/// <summary>
		/// BER form. A byte below 0x80 is the length itself. Otherwise its low nibble counts the
		/// following big-endian length bytes. Example: 82 01 F4 gives 500.
		/// </summary>
		public override uint GetLengthHelper( byte[] buffer, uint bufLength, uint maxLength, ref uint location )
		{
			// Check to see if we are at or past the end of the buffer (which would be invalid)
			if (bufLength <= location)
			{
				throw new ArgumentException("The location is at the end of the buffer");
			}

			// Values starting with high bit set (less 0x7F) are multibyte length indicators.
			if ((buffer[location] & 0x80) == 0x80)
			{
				// The low bits hold the number of actual length bytes to calculate.
				var lengthBytes = (uint)(buffer[location] & 0x0F);

				// Verify that there are enough bytes left in the buffer.
				if ( ( ulong )bufLength <= ( ulong )location + lengthBytes )
				{
					throw new ArgumentException("Invalid location for a length indicator");
				}

				// Parse length
				uint length = 0;
				for (int i = 0; i < lengthBytes; i++ )
				{
					// Perform masking
					length = (length << 8) | buffer[location + 1 + i];
				}

				// Throwing here lets TlvParser fall back to the simple format when a byte that
				// looked like BER does not fit.
				if (length > maxLength)
				{
					throw new Exception("Length of TLV exceeds max allowed length");
				}

				location = location + lengthBytes;

				return length;
			}

			// Single byte can not have a length greater than 127.
			return buffer[location];
		}
	}

	public static class TlvParser
	{
		/// <summary>
		/// BER is tried first. Any exception retries with the simple format, and exceptions from
		/// that retry reach the caller.
		/// </summary>
		public static List<Tlv> Parse(byte[] buffer)
		{
			try
			{
				return new BerTlvParser().Parse( buffer );
			}
			catch (Exception)
			{
				return new SimpleTlvParser().Parse( buffer );
			}
		}

		public static List<Tlv> Parse(byte[] tBuff, byte[] vBuff)
		{
			try
			{
				return new BerTlvParser().Parse( tBuff, vBuff );
			}
			catch ( Exception)
			{
				return new SimpleTlvParser().Parse(tBuff, vBuff);
			}
		}
	}
}
