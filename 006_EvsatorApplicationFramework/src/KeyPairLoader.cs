/*
 * Supplies certificates with their private keys from files. A file is either a PKCS#12 bundle or a
 * certificate with a PEM key file of the same name and a ".key" extension. LoadCertificate first
 * has GenerateSslCert create a self-signed RSA certificate when the named file is absent, then
 * returns an X509Certificate2 that carries the key. LoadKeyPair returns BouncyCastle certificate
 * and key objects instead. PasswordFinder hands the same password to the PEM reader for encrypted
 * keys.
 */
using log4net;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using System;
using System.Collections;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using X509Certificate = Org.BouncyCastle.X509.X509Certificate;

namespace Evsator.Application.Framework {
	public static class KeyPairLoader {
		/// <summary>
		/// Does nothing for an empty name or an existing file. Otherwise it writes a PKCS#12 store
		/// under the given name, whatever its extension, and a DER copy of the certificate beside
		/// it with a ".cer" extension.
		/// </summary>
		private static void GenerateSslCert( string certFileName, string password ) {
			if ( string.IsNullOrEmpty( certFileName ) ) return;
			if ( File.Exists( certFileName ) ) return;

			var keyPairGenerator = GeneratorUtilities.GetKeyPairGenerator( "RSA" );
			keyPairGenerator.Init( new KeyGenerationParameters( new SecureRandom(), 2048 ) );
			AsymmetricCipherKeyPair cp = keyPairGenerator.GenerateKeyPair();

			var values = new Hashtable();
			var ord = new ArrayList();

			values[X509Name.CN] = "PACSService";
			ord.Add( X509Name.CN );

			var dn = new X509Name( ord, values );

			var gen = new X509V3CertificateGenerator();
			gen.SetSerialNumber( new Org.BouncyCastle.Math.BigInteger( 128, new SecureRandom() ) );
			gen.SetIssuerDN( dn );
			gen.SetNotBefore( DateTime.Now );
			// 30 * 365 = 10950 days, about thirty years with leap days ignored.
			gen.SetNotAfter( DateTime.Now.AddDays( 30 * 365 ) );
			gen.SetSubjectDN( dn );
			gen.SetPublicKey( cp.Public );
			X509Certificate cert = gen.Generate( new Asn1SignatureFactory( "SHA256WITHRSA", cp.Private ) );

			var newStore = new Pkcs12Store();
			newStore.SetKeyEntry( "PACSService", new AsymmetricKeyEntry( cp.Private ), new[]{ new X509CertificateEntry( cert ) } );
			using ( FileStream fout = File.OpenWrite( certFileName ) ) {
				newStore.Save( fout, password.ToCharArray(), new SecureRandom() );
			}
			File.WriteAllBytes( Path.ChangeExtension( certFileName, "cer" ), cert.GetEncoded() );
		}

		/// <summary>
		/// Builds a certificate with its private key attached; a missing file is generated first. A
		/// ".pfx" or ".p12" file, or one with no ".key" file beside it, is opened directly, and any
		/// other file is read as a certificate whose private key is in a PEM file with the same
		/// name and a ".key" extension.
		/// </summary>
		public static X509Certificate2 LoadCertificate( string filename, string password ) {
			GenerateSslCert( filename, password );
			// An empty password is passed as null, so an unprotected PKCS#12 file still opens. The
			// storage flags put the key in the machine key store and keep it there after the
			// object is released.
			if ( IsPkcs12File( filename ) || !File.Exists( Path.ChangeExtension( filename, "key" ) ) ) return new X509Certificate2( filename, password == "" ? null : password, X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.PersistKeySet );

			using ( var keyReader = new StreamReader( File.OpenRead( Path.ChangeExtension( filename, "key" ) ) ) ) {
				var pemReader = new PemReader( keyReader, new PasswordFinder( password ) );
				var key = pemReader.ReadObject();
				if ( !( key is AsymmetricCipherKeyPair ) ) throw new ApplicationException( "Could not read private key" );
				var keyPair = (AsymmetricCipherKeyPair)key;

				var newStore = new Pkcs12Store();
				// The platform loads the certificate, and BouncyCastle re-parses its raw DER bytes
				// so it can sit beside the PEM key in one in-memory PKCS#12 store.
				newStore.SetKeyEntry( "", new AsymmetricKeyEntry( keyPair.Private ), new[]{ new X509CertificateEntry( new X509CertificateParser().ReadCertificate( new System.Security.Cryptography.X509Certificates.X509Certificate( filename ).GetRawCertData() ) ) } );

				using ( var ms = new MemoryStream() ) {
					newStore.Save( ms, password.ToCharArray(), new SecureRandom() );
					// The store is serialized and imported again, so the returned X509Certificate2
					// holds the certificate and private key together.
					return new X509Certificate2( ms.ToArray(), password == "" ? null : password, X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.PersistKeySet );
				}
			}
		}

		public static void LoadKeyPair( string filename, string password, out X509Certificate certificate, out AsymmetricKeyParameter privateKey ) {
			if ( IsPkcs12File( filename ) ) {
				using ( var fs = new FileStream( filename, FileMode.Open, FileAccess.Read ) ) {
					var store = new Pkcs12Store( fs, password.ToCharArray() );

					string alias = "";
					// When several key entries exist, the last one the enumeration returns wins,
					// and the certificate and key are both read under that alias.
					foreach ( string entry in store.Aliases ) {
						if ( store.IsKeyEntry( entry ) ) alias = entry;
					}
					privateKey = store.GetKey( alias ).Key;
					certificate = store.GetCertificate( alias ).Certificate;
				}
			}
			else {
				using ( var fs = new FileStream( filename, FileMode.Open, FileAccess.Read ) ) {
					var certificateParser = new X509CertificateParser();
					certificate = certificateParser.ReadCertificate( fs );
				}
				using ( var keyReader = new StreamReader( File.OpenRead( Path.ChangeExtension( filename, "key" ) ) ) ) {
					var pemReader = new PemReader( keyReader, new PasswordFinder( password ) );
					object key = pemReader.ReadObject();
					// Unlike in LoadCertificate, a PEM object that isn't a key pair fails this
					// cast with InvalidCastException rather than an ApplicationException.
					privateKey = ( (AsymmetricCipherKeyPair)key ).Private;
				}
			}
		}

		private static bool IsPkcs12File( string filename ) {
			// The extension is compared in lower case, so "cert.PFX" counts; the null-coalesce
			// covers a null extension.
			string ext = ( Path.GetExtension( filename ) ?? "" ).ToLower();
			return ext == ".pfx" || ext == ".p12";
		}
	}

	internal class PasswordFinder : IPasswordFinder {
		private readonly string _password;

		public PasswordFinder( string password ) => _password = password;

		public char[] GetPassword() => _password.ToCharArray();
	}
}
