using System;
using Org.BouncyCastle.Math;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	/// Converts raw data to a printable number.
	/// </summary>
	internal class NumberConverter : IDataConverter
	{
		/// <summary>
		/// Treats the data as little-endian. The caller's array is reversed in place, so the caller
		/// sees it modified afterward.
		/// </summary>
		public object Convert( byte[] data )
		{
			Array.Reverse( data );
			// The data is read as an unsigned magnitude, so a set high bit in the original
			// last byte still gives a non-negative number.
			return new BigInteger( 1, data ).ToString( 10 );
		}
	}
}
