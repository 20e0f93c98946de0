/*
 * Parses BER-encoded CMS signed data and returns the encoded bytes of a certificate from its store
 * that matches a signer's ID. It returns null when parsing throws or no certificate matches, and
 * logs failures only at debug level.
 */
using System;
using log4net;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.X509;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	///     A data converter for BER-encoded CMS records.
	/// </summary>
	internal class SignatureCertificateConverter : IDataConverter
	{
		private static readonly ILog logger = LogManager.GetLogger( typeof( SignatureCertificateConverter ) );

		public object Convert( byte[] data )
		{
			try
			{
				var cmsSignedData = new CmsSignedData( data );

				foreach ( SignerInformation signer in cmsSignedData.GetSignerInfos().GetSigners() )
				{
					foreach ( X509Certificate cert in cmsSignedData.GetCertificates( "Collection" ).GetMatches( signer.SignerID ) )
					{
						// Returns on the first match, so any later matches or signers are never
						// looked at.
						return cert.GetEncoded();
					}
				}
			}
			catch ( Exception e )
			{
				logger.DebugFormat( "Could not extract signature certificate: {0}", e.Message );
			}

			return null;
		}
	}
}
