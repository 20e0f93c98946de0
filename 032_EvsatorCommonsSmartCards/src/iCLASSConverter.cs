using System;
using log4net;
using Org.BouncyCastle.Math;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	///     Converts the binary iCLASS card number to a string.
	/// </summary>
	internal class iCLASSConverter : IDataConverter
	{
		private static readonly ILog log = LogManager.GetLogger( typeof( iCLASSConverter ) );

		/// <summary>
		/// Produces "first-last", two decimal numbers cut out of the card's bit string. The cut
		/// positions depend on the bit length.
		/// </summary>
		public object Convert( byte[] data )
		{
			// Bad input is only logged. A null array then fails when the BigInteger is built, and
			// any other length falls through to the format switch.
			if ( data == null || data.Length != 8 )
			{
				log.Error( "Invalid data for iCLASS card number" );
			}

			// Convert the bytes to an integer in binary form.
			var cardNum = new BigInteger( data ).ToString( 2 );

			// There is a 0x01 prefix that isn't included, remove it for now.
			cardNum = cardNum.Substring( 1, cardNum.Length - 1 );

			string first,
			       last;

			// The switch key is the bit count after the leading bit is dropped, so leading zero
			// bits of the value itself are lost too. Example for 26 bits: bit 0 is skipped, bits
			// 1-8 form the first number and bits 9-24 the second.
			switch ( cardNum.Length )
			{
				case 26:
					first = cardNum.Substring( 1, 8 );
					last  = cardNum.Substring( 9, 16 );
					break;

				case 32:
					first = cardNum.Substring( 0, 14 );
					last  = cardNum.Substring( 15, 16 );
					break;

				case 34:
					first = cardNum.Substring( 1, 16 );
					last  = cardNum.Substring( 17, 16 );
					break;

				case 35:
					first = cardNum.Substring( 2, 12 );
					last  = cardNum.Substring( 14, 20 );
					break;

				case 36:
					first = cardNum.Substring( 3, 8 );
					last  = cardNum.Substring( 11, 24 );
					break;

				case 37:
					first = cardNum.Substring( 0, 16 );
					last  = cardNum.Substring( 16, 20 );
					break;

				default:
					// Any bit length not listed here throws, so callers get no partial result.
					throw new Exception( "Unsupported card format: " + cardNum.Length );
			}

			// BigInteger(string, 2) parses the bit string, and ToString(10) prints it. "00000101"
			// gives "5".
			return new BigInteger( first, 2 ).ToString( 10 )
			       + "-"
			       + new BigInteger( last, 2 ).ToString( 10 );
		}
	}
}
