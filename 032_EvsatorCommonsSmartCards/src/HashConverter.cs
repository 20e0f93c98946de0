/*
 * Hashes raw card data with the IDigest given at construction and returns the digest bytes. When
 * debug logging is on, it also logs them as hex under the given name. The same digest instance is
 * reused on every call.
 */
using System;
using log4net;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Security;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	///     Computes a digest of the data using the given digest algorithm.
	/// </summary>
	internal class HashConverter : IDataConverter
	{
		private static readonly ILog log = LogManager.GetLogger( typeof( HashConverter ) );

		private readonly IDigest digest;
		private readonly string  name;

		internal HashConverter( IDigest digest, string name )
		{
			this.digest = digest;
			this.name   = name;
		}

		public object Convert( byte[] data )
		{
			var ret = DigestUtilities.DoFinal( digest, data );

			if ( log.IsDebugEnabled )
			{
				var hex = "";

				foreach ( byte b in ret )
				{
					// Each byte becomes two lowercase hex digits, so 0x0A gives "0a".
					hex += b.ToString( "x2" );
				}

				log.DebugFormat( "Computed {0} element: {1}", name, hex );
			}

			return ret;
		}
	}
}
