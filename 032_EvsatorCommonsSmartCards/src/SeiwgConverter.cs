using System;
using System.Text;
using log4net;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	///     Converts the binary SEIWG card number to a string.
	/// </summary>
	internal class SeiwgConverter : IDataConverter
	{
		private static readonly ILog log = LogManager.GetLogger( typeof( SeiwgConverter ) );

		/// <summary>
		///     Converts the SEIWG data into the card number string.
		/// </summary>
		/// <returns>The converted byte array to an appropriate object.</returns>
		public object Convert( byte[] data )
		{
			// Inputs shorter than 48 bytes give an empty string rather than an exception. A null
			// array is not checked and throws on the length test.
			if ( data.Length < 48 )
			{
				log.ErrorFormat( "Data is not the correct length for SEIWG." );
				return string.Empty;
			}

			// When byte 26 is not 0x3F, the result joins eight ASCII fields and skips the single
			// bytes between them (13, 18, 25, 27, 29). That gives 4+4+6+1+1+9+5+2 = 32 characters.
			if ( data[ 26 ] != 0x3F )
			{
				return Encoding.ASCII.GetString( data,  9, 4 )
				       + Encoding.ASCII.GetString( data, 14, 4 )
				       + Encoding.ASCII.GetString( data, 19, 6 )
				       + Encoding.ASCII.GetString( data, 26, 1 )
				       + Encoding.ASCII.GetString( data, 28, 1 )
				       + Encoding.ASCII.GetString( data, 30, 9 )
				       + Encoding.ASCII.GetString( data, 39, 5 )
				       + Encoding.ASCII.GetString( data, 44, 2 );
			}

			// Otherwise only the 17 bytes starting at offset 9 are returned.
			return Encoding.ASCII.GetString( data, 9, 17 );
		}
	}
}
