/*
 * Verifies PKCS#7 detached signatures, extracts signer certificates from encoded signed messages,
 * and turns an X.509 certificate's RSA public key into RSAParameters, through P/Invoke calls into
 * crypt32.dll. The verify and extract paths share one native sequence: open a decode handle, feed
 * the encoded bytes with CryptMsgUpdate, read the signer's CERT_INFO with the size-then-fill
 * pattern, open a store over the message's own certificates, and look up the signer by that
 * CERT_INFO. Every native resource (message handle, store, certificate context, CryptMemAlloc
 * buffer) is released by the method that obtained it, except a signer context that is deliberately
 * handed back to the caller. The key conversion has crypt32 decode the key into a CryptoAPI
 * public-key blob, then reverses its little-endian fields into the big-endian order RSAParameters
 * uses.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

using x509cert = System.Security.Cryptography.X509Certificates.X509Certificate;
using x509certcolection = System.Security.Cryptography.X509Certificates.X509Certificate2Collection;
using System.Security.Cryptography.X509Certificates;
using TorriBex;
using System.Security.Cryptography;
using Org.BouncyCastle.Utilities;

namespace TorriBex.Cryptography
{
	/// <summary>
	/// Static P/Invoke surface plus helpers; the struct layouts and enum values below mirror native
	/// definitions, so their field order and numbers must stay as written for marshaling to read
	/// the right offsets.
	/// </summary>
	public class Crypt32
	{
		/// <summary>
		/// Evaluates to 0x000B0000; used with a CERT_INFO pointer so the store lookup matches on
		/// issuer and serial number.
		/// </summary>
		public const uint CERT_FIND_SUBJECT_CERT = (0x0000000B << 16);
		/// <summary>
		/// Predefined structure type passed as a small integer cast to IntPtr, asking
		/// CryptDecodeObjectEx for a CryptoAPI public-key blob.
		/// </summary>
		public const Int32 RSA_CSP_PUBLICKEYBLOB = (19);
		/// <summary>
		/// Value 1, which is numerically the same as X509_ASN_ENCODING, so OR-ing it with
		/// PKCS_7_ASN_ENCODING gives the encoding 0x00010001.
		/// </summary>
		public const Int32 X509_CERT = (1);

		/// <summary>
		/// HRESULT recorded as the last error when the caller's encoding type lacks the PKCS#7 bit.
		/// </summary>
		public const UInt32 E_INVALIDARG = 0x80070057;
		/// <summary>
		/// HRESULT recorded as the last error when no signer certificate could be obtained.
		/// </summary>
		public const UInt32 CRYPT_E_NOT_FOUND = 0x80092004;

		/// <summary>
		/// Returns a message handle, or IntPtr.Zero on failure; each successful handle must be
		/// released with CryptMsgClose.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern IntPtr CryptMsgOpenToDecode(
				MessageEncodingType msgEncodingType,
				MessageFlags msgFlags,
				MessageType msgType,
				IntPtr cryptProvider,
				IntPtr recipientInfo,
				IntPtr streamInfo
				);

		/// <summary>
		/// The array is marshaled with cbData as its length; fFinal must be true on the last chunk
		/// of each input stream.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CryptMsgUpdate(
				IntPtr hCryptMsg,
				[MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.I1, SizeParamIndex = 2)] byte[] pbData,
				UInt32 cbData,
				Boolean fFinal
				);

		/// <summary>
		/// Releases memory obtained from CryptMemAlloc, such as the CERT_INFO buffer built by
		/// CRYPT_GetSignerCertInfoFromMsg.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern void CryptMemFree(
				IntPtr pv
				);

		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CryptMsgClose(
				IntPtr hCryptMsg
				);

		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern IntPtr CryptMemAlloc(
				UInt32 size
				);

		/// <summary>
		/// With pvData set to IntPtr.Zero, only the required size is written to pcbData; a second
		/// call with a buffer of that size fills it.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CryptMsgGetParam(
				IntPtr hCryptMsg,
				CryptMessageParamType dwParamType,
				UInt32 dwIndex, //0
				IntPtr pvData,
				[In][Out] ref UInt32 pcbData
				);

		/// <summary>
		/// With CMSG_CTRL_VERIFY_SIGNATURE, pvCtrlPara points to the CERT_INFO whose public key
		/// checks the signature.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CryptMsgControl(
				IntPtr hCryptMsg,
				UInt32 flags, //0
				CryptMessageControlType controlType,
				IntPtr pvCtrlPara
				);

		/// <summary>
		/// With CERT_STORE_PROV_MSG, pvPara is a message handle and the store exposes the
		/// certificates carried inside that message.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern IntPtr CertOpenStore(
				CertOpenStoreProvider storeProvider,
				MessageEncodingType msgEncodingType,
				IntPtr hCryptProv,
				CertOpenStoreFlags flags,
				IntPtr pvPara
				);

		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CertCloseStore(
				IntPtr hCertStore,
				CertCloseStoreFlags flags
				);

		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CertFreeCertificateContext(
				IntPtr hCryptMsg
				);

		/// <summary>
		/// Returns a certificate context that the caller must release with
		/// CertFreeCertificateContext, or IntPtr.Zero when nothing matches.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern IntPtr CertFindCertificateInStore(
				IntPtr hCertStore,
				MessageEncodingType dwCertEncodingType,
				UInt32 dwFindFlags, // 0
				UInt32 dwFindType,
				IntPtr pvFindPara,
				IntPtr pPrevCertContext // null
				);

		/// <summary>
		/// Records a Win32 last-error code so callers of the managed helpers see a failure reason
		/// alongside a false or null result.
		/// </summary>
		[DllImport("kernel32.dll", SetLastError = true)]
		public static extern void SetLastError(UInt32 error);

		/// <summary>
		/// Builds a native certificate context from DER bytes; the context is owned by the caller.
		/// </summary>
		[DllImport("Crypt32.DLL", SetLastError = true)]
		public static extern IntPtr CertCreateCertificateContext(Int32 dwCertEncodingType, Byte[] pbCertEncoded, Int32 cbCertEncoded);

		/// <summary>
		/// Passing a null pvStructInfo makes this report the required output size in cbStructInfo.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CryptDecodeObjectEx(UInt32 CertEncodingType, IntPtr lpszStructType, Byte[] pbEncoded, UInt32 cbEncoded, UInt32 flags, IntPtr pDecodePara,
			[In, Out] Byte[] pvStructInfo, ref UInt32 cbStructInfo);

		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CryptEncodeObjectEx(UInt32 CertEncodingType, IntPtr lpszStructType, [In, Out] Byte[] pvStructInfo, UInt32 flags, IntPtr pEncodePara,
			Byte[] pvEncoded, ref UInt32 pcbStructInfo);

		/// <summary>
		/// Checks the signature on an encoded certificate against the given public key info.
		/// </summary>
		[DllImport("crypt32.dll", SetLastError = true)]
		public static extern Boolean CryptVerifyCertificateSignature(
			IntPtr hCryptProv,                      // Handle to cryptographic service provider
			UInt32 dwCertEncodingType,           // Encoding type for the certificate
			Byte[] pbEncoded,       // Points to the certificate
			UInt32 cbEncoded,       // Length, in bytes, of the certificate
			ref CERT_PUBLIC_KEY_INFO pPublicKey   // Points to the public key information structure
		);		
		 

		/// <summary>
		/// Native verify parameters; only dwMsgAndCertEncodingType and hCryptProv are read by the
		/// helpers here.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct CRYPT_VERIFY_MESSAGE_PARA
		{
			public Int32 cbSize;
			public Crypt32.MessageEncodingType dwMsgAndCertEncodingType;
			public IntPtr hCryptProv;
			public IntPtr pfnGetSignerCertificate;
			public IntPtr pvGetArg;
		}

		/// <summary>
		/// Native CERT_CONTEXT header read through Marshal.PtrToStructure; pbCertEncoded and
		/// cbCertEncoded give the DER bytes, pCertInfo the parsed fields.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct CERT_CONTEXT
		{
			public UInt32 dwCertEncodingType;
			public IntPtr pbCertEncoded;
			public UInt32 cbCertEncoded;
			public IntPtr pCertInfo;
			public IntPtr hCertStore;
		};

		/// <summary>
		/// Length-prefixed pointer to native bytes.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct CRYPT_BLOB
		{
			public UInt32 cbData;
			public IntPtr pbData;
		}

		/// <summary>
		/// Low and high halves of a native 64-bit FILETIME value.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct FILETIME
		{
			public UInt32 DateTimeLow;
			public UInt32 DateTimeHigh;
		}

		/// <summary>
		/// pszObjId is kept as a raw pointer so marshaling does not convert the native string.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		public struct CRYPT_ALGORITHM_IDENTIFIER
		{
			public IntPtr pszObjId;
			public CRYPT_BLOB Parameters;
		}

		/// <summary>
		/// Algorithm plus the raw public key bits, as embedded in CERT_INFO.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct CERT_PUBLIC_KEY_INFO
		{
			   public CRYPT_ALGORITHM_IDENTIFIER Algorithm;
			   public CRYPT_BIT_BLOB PublicKey;
		}

		/// <summary>
		/// Like CRYPT_BLOB, with cUnusedBits counting the padding bits in the last byte.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct CRYPT_BIT_BLOB
		{
			public UInt32 cbData;
			public IntPtr pbData;
			public UInt32 cUnusedBits;
		 }

		/// <summary>
		/// Leading 20 bytes of a CryptoAPI RSA public-key blob: an 8-byte header (type, version,
		/// reserved, algorithm) then magic, bit length and exponent; the little-endian modulus
		/// follows directly after.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct PUBKEYBLOBHEADERS
		{
			public Byte bType;
			public Byte bVersion;
			public Int16 reserved;
			public UInt32 aiKeyAlg;
			public UInt32 magic;
			public UInt32 bitlen;
			public UInt32 pubexp; //The public exponent of the public key blob.
		}

		/// <summary>
		/// Native CERT_INFO layout; field order must match exactly because nested structs shift
		/// every later offset.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct CERT_INFO
		{
			public UInt32 dwVersion;
			public CRYPT_BLOB SerialNumber;
			public CRYPT_ALGORITHM_IDENTIFIER SignatureAlgorithm;
			public CRYPT_BLOB Issuer;
			public FILETIME NotBefore;
			public FILETIME NotAfter;
			public CRYPT_BLOB Subject;
			public CERT_PUBLIC_KEY_INFO SubjectPublicKeyInfo;
			public CRYPT_BIT_BLOB IssuerUniqueId;
			public CRYPT_BIT_BLOB SubjectUniqueId;
			public UInt32 cExtension;
			public IntPtr rgExtension;
		};

		/// <summary>
		/// Bit flags for CryptMsgOpenToDecode; the helpers use only CMSG_DETACHED_FLAG or no flags.
		/// </summary>
		[Flags]
		public enum MessageFlags : uint
		{
			CMSG_BARE_CONTENT_FLAG = 0x00000001,
			CMSG_LENGTH_ONLY_FLAG = 0x00000002,
			CMSG_DETACHED_FLAG = 0x00000004,
			CMSG_AUTHENTICATED_ATTRIBUTES_FLAG = 0x00000008,
			CMSG_CONTENTS_OCTETS_FLAG = 0x00000010,
			CMSG_MAX_LENGTH_FLAG = 0x00000020,
			CMSG_CMS_ENCAPSULATED_CONTENT_FLAG = 0x00000040,
			CMSG_CRYPT_RELEASE_CONTEXT_FLAG = 0x00008000,
		}

		/// <summary>
		/// Several names share one value, so CRYPT_ASN_ENCODING, X509_ASN_ENCODING and
		/// X509AsnEncoding are indistinguishable at run time.
		/// </summary>
		public enum MessageEncodingType : uint
		{
			CRYPT_ASN_ENCODING = 0x00000001,
			CRYPT_NDR_ENCODING = 0x00000002,
			X509_ASN_ENCODING = 0x00000001,
			X509_NDR_ENCODING = 0x00000002,
			PKCS_7_ASN_ENCODING = 0x00010000,
			PKCS_7_NDR_ENCODING = 0x00020000,
			X509AsnEncoding = X509_ASN_ENCODING,
			PKCSAsnEncoding = PKCS_7_ASN_ENCODING,
		}

		/// <summary>
		/// Alias exposing X509_CERT under a grouped name.
		/// </summary>
		public static class CertificateDecodeType
		{
			public const Int32 X509Cert = X509_CERT;
		}

		/// <summary>
		/// CMSG_NONE lets the decoder take the message type from the encoded data itself.
		/// </summary>
		public enum MessageType : uint
		{
			CMSG_NONE = 0,
			CMSG_DATA = 1,
			CMSG_SIGNED = 2,
			CMSG_ENVELOPED = 3,
			CMSG_SIGNED_AND_ENVELOPED = 4,
			CMSG_HASHED = 5,
			CMSG_ENCRYPTED = 6,
		}


		/// <summary>
		/// Control codes for CryptMsgControl; the helpers issue only CMSG_CTRL_VERIFY_SIGNATURE.
		/// </summary>
		public enum CryptMessageControlType
		{
			CMSG_CTRL_VERIFY_SIGNATURE = 1,
			CMSG_CTRL_DECRYPT = 2,
			CMSG_CTRL_VERIFY_HASH = 5,
			CMSG_CTRL_ADD_SIGNER = 6,
			CMSG_CTRL_DEL_SIGNER = 7,
			CMSG_CTRL_ADD_SIGNER_UNAUTH_ATTR = 8,
			CMSG_CTRL_DEL_SIGNER_UNAUTH_ATTR = 9,
			CMSG_CTRL_ADD_CERT = 10,
			CMSG_CTRL_DEL_CERT = 11,
			CMSG_CTRL_ADD_CRL = 12,
			CMSG_CTRL_DEL_CRL = 13,
			CMSG_CTRL_ADD_ATTR_CERT = 14,
			CMSG_CTRL_DEL_ATTR_CERT = 15,
			CMSG_CTRL_KEY_TRANS_DECRYPT = 16,
			CMSG_CTRL_KEY_AGREE_DECRYPT = 17,
			CMSG_CTRL_MAIL_LIST_DECRYPT = 18,
			CMSG_CTRL_VERIFY_SIGNATURE_EX = 19,
			CMSG_CTRL_ADD_CMS_SIGNER_INFO = 20,
		}

		/// <summary>
		/// Parameter codes for CryptMsgGetParam; the index argument selects a signer for the
		/// signer-related codes.
		/// </summary>
		public enum CryptMessageParamType : uint
		{
			CMSG_TYPE_PARAM = 1,
			CMSG_CONTENT_PARAM = 2,
			CMSG_BARE_CONTENT_PARAM = 3,
			CMSG_INNER_CONTENT_TYPE_PARAM = 4,
			CMSG_SIGNER_COUNT_PARAM = 5,
			CMSG_SIGNER_INFO_PARAM = 6,
			CMSG_SIGNER_CERT_INFO_PARAM = 7,
			CMSG_SIGNER_HASH_ALGORITHM_PARAM = 8,
			CMSG_SIGNER_AUTH_ATTR_PARAM = 9,
			CMSG_SIGNER_UNAUTH_ATTR_PARAM = 10,
			CMSG_CERT_COUNT_PARAM = 11,
			CMSG_CERT_PARAM = 12,
			CMSG_CRL_COUNT_PARAM = 13,
			CMSG_CRL_PARAM = 14,
			CMSG_ENVELOPE_ALGORITHM_PARAM = 15,
			CMSG_RECIPIENT_COUNT_PARAM = 17,
			CMSG_RECIPIENT_INDEX_PARAM = 18,
			CMSG_RECIPIENT_INFO_PARAM = 19,
			CMSG_HASH_ALGORITHM_PARAM = 20,
			CMSG_HASH_DATA_PARAM = 21,
			CMSG_COMPUTED_HASH_PARAM = 22,
			CMSG_ENCRYPT_PARAM = 26,
			CMSG_ENCRYPTED_DIGEST = 27,
			CMSG_ENCODED_SIGNER = 28,
			CMSG_ENCODED_MESSAGE = 29,
			CMSG_VERSION_PARAM = 30,
			CMSG_ATTR_CERT_COUNT_PARAM = 31,
			CMSG_ATTR_CERT_PARAM = 32,
			CMSG_CMS_RECIPIENT_COUNT_PARAM = 33,
			CMSG_CMS_RECIPIENT_INDEX_PARAM = 34,
			CMSG_CMS_RECIPIENT_ENCRYPTED_KEY_INDEX_PARAM = 35,
			CMSG_CMS_RECIPIENT_INFO_PARAM = 36,
			CMSG_UNPROTECTED_ATTR_PARAM = 37,
			CMSG_SIGNER_CERT_ID_PARAM = 38,
			CMSG_CMS_SIGNER_INFO_PARAM = 39,
		}

		/// <summary>
		/// Duplicate values are aliases of the wide-character providers.
		/// </summary>
		public enum CertOpenStoreProvider : uint
		{
			CERT_STORE_PROV_MSG = 1,
			CERT_STORE_PROV_MEMORY = 2,
			CERT_STORE_PROV_FILE = 3,
			CERT_STORE_PROV_REG = 4,
			CERT_STORE_PROV_PKCS7 = 5,
			CERT_STORE_PROV_SERIALIZED = 6,
			CERT_STORE_PROV_FILENAME_A = 7,
			CERT_STORE_PROV_FILENAME_W = 8,
			CERT_STORE_PROV_SYSTEM_A = 9,
			CERT_STORE_PROV_SYSTEM_W = 10,
			CERT_STORE_PROV_SYSTEM = 10,
			CERT_STORE_PROV_COLLECTION = 11,
			CERT_STORE_PROV_SYSTEM_REGISTRY_A = 12,
			CERT_STORE_PROV_SYSTEM_REGISTRY_W = 13,
			CERT_STORE_PROV_SYSTEM_REGISTRY = 13,
			CERT_STORE_PROV_PHYSICAL_W = 14,
			CERT_STORE_PROV_PHYSICAL = 14,
			CERT_STORE_PROV_SMART_CARD_W = 15,
			CERT_STORE_PROV_SMART_CARD = 15,
			CERT_STORE_PROV_LDAP_W = 16,
			CERT_STORE_PROV_LDAP = 16,
		}

		/// <summary>
		/// Single-bit flags; CERT_STORE_NO_FLAGS is used when opening the message store.
		/// </summary>
		public enum CertOpenStoreFlags : uint
		{
			CERT_STORE_NO_FLAGS = 0,
			CERT_STORE_NO_CRYPT_RELEASE_FLAG = 1 << 0,
			CERT_STORE_SET_LOCALIZED_NAME_FLAG = 1 << 1,
			CERT_STORE_DEFER_CLOSE_UNTIL_LAST_FREE_FLAG = 1 << 2,
			CERT_STORE_DELETE_FLAG = 1 << 4,
			CERT_STORE_UNSAFE_PHYSICAL_FLAG = 1 << 5,
			CERT_STORE_SHARE_STORE_FLAG = 1 << 6,
			CERT_STORE_SHARE_CONTEXT_FLAG = 1 << 7,
			CERT_STORE_MANIFOLD_FLAG = 1 << 8,
			CERT_STORE_ENUM_ARCHIVED_FLAG = 1 << 9,
			CERT_STORE_UPDATE_KEYID_FLAG = 1 << 10,
			CERT_STORE_BACKUP_RESTORE_FLAG = 1 << 11,
			CERT_STORE_MAXIMUM_ALLOWED_FLAG = 1 << 12,
			CERT_STORE_CREATE_NEW_FLAG = 1 << 13,
			CERT_STORE_OPEN_EXISTING_FLAG = 1 << 14,
			CERT_STORE_READONLY_FLAG = 1 << 15,
		}

		/// <summary>
		/// Flags for CertCloseStore; the helpers always close with no flags.
		/// </summary>
		public enum CertCloseStoreFlags : uint
		{
			CERT_CLOSE_STORE_NO_FLAG = 0,
			CERT_CLOSE_STORE_FORCE_FLAG = 0x00000001,
			CERT_CLOSE_STORE_CHECK_FLAG = 0x00000002,
		}

		/// <summary>
		/// Verifies signer dwSignerIndex of a detached signature over the concatenated chunks of
		/// rgpbToBeSigned, returning true only when the signature checks out against a signer
		/// certificate. The certificate is taken from the message itself, or failing that from
		/// getSignerCertCallback. rgpbToBeSigned and rgcbToBeSigned must each hold at least
		/// cToBeSigned entries.
		/// </summary>
		public static Boolean CryptVerifyDetachedMessageSignature(
			ref CRYPT_VERIFY_MESSAGE_PARA pVerifyPara,
			UInt32 dwSignerIndex,
			Byte[] pbDetachedSignBlob,
			UInt32 cbDetachedSignBlob,
			UInt32 cToBeSigned,
			Byte[][] rgpbToBeSigned,
			UInt32[] rgcbToBeSigned,
			ref IntPtr ppSignerCert,
			Func<byte[]> getSignerCertCallback)
		{
			Boolean fReturn = false;
			// Requires the PKCS#7 bit: for example 0x00000001 & 0x00010000 is 0 and is rejected,
			// while 0x00010001 passes.
			if ((pVerifyPara.dwMsgAndCertEncodingType & MessageEncodingType.PKCS_7_ASN_ENCODING) != MessageEncodingType.PKCS_7_ASN_ENCODING)
			{
				SetLastError(E_INVALIDARG);
				return false;
			}
			// The detached flag tells the decoder that the signed content is not inside the blob
			// and will arrive in later updates.
			IntPtr hMsg = CryptMsgOpenToDecode(pVerifyPara.dwMsgAndCertEncodingType, MessageFlags.CMSG_DETACHED_FLAG, MessageType.CMSG_NONE, pVerifyPara.hCryptProv, IntPtr.Zero, IntPtr.Zero);
			if (hMsg != IntPtr.Zero)
			{
				// The signature blob is a complete stream on its own, so it is sent with fFinal
				// true before any content.
				fReturn = CryptMsgUpdate(hMsg, pbDetachedSignBlob, cbDetachedSignBlob, true);
				if (fReturn)
				{
					// Streams the content in order and marks only the last chunk final; with
					// cToBeSigned equal to 0 no content is fed, and the loop stops at the first
					// failed update.
					for (UInt32 i = 0; fReturn && i < cToBeSigned; i++)
						fReturn = CryptMsgUpdate(hMsg, rgpbToBeSigned[i], rgcbToBeSigned[i], i == (cToBeSigned - 1) ? true : false);
				}
				if (fReturn)
				{
					// Resets the result so every path below must earn true through an actual
					// signature check.
					fReturn = false;
					Boolean fSignerCertFound = false;
					// Reads the signer's issuer and serial number into a CryptMemAlloc buffer that
					// is freed further down on every path.
					IntPtr pCertInfo = CRYPT_GetSignerCertInfoFromMsg(hMsg, dwSignerIndex);
					if (pCertInfo != IntPtr.Zero)
					{
						// Opens a store over the certificates embedded in the message, where the
						// signer's certificate is searched for.
						IntPtr hMsgCertStore = CertOpenStore(CertOpenStoreProvider.CERT_STORE_PROV_MSG, pVerifyPara.dwMsgAndCertEncodingType, pVerifyPara.hCryptProv, CertOpenStoreFlags.CERT_STORE_NO_FLAGS, hMsg);
						if (hMsgCertStore != IntPtr.Zero)
						{
							// Yields a context owned by this method, which is either handed to the
							// caller or freed.
							IntPtr pSignerCert = CRYPT_GetSignerCertificate(hMsg, pVerifyPara, pCertInfo, hMsgCertStore);
							if (pSignerCert != IntPtr.Zero)
							{
								fSignerCertFound = true;
								CERT_CONTEXT ctx = (CERT_CONTEXT)Marshal.PtrToStructure(pSignerCert, typeof(CERT_CONTEXT));
								// Verification uses the public key in the found certificate's
								// CERT_INFO.
								fReturn = CryptMsgControl(hMsg, 0, CryptMessageControlType.CMSG_CTRL_VERIFY_SIGNATURE, ctx.pCertInfo);

								// The context is handed out only when verification succeeded and
								// the caller passed a non-zero ppSignerCert on entry; otherwise it
								// is released here.
								if (fReturn && ppSignerCert != IntPtr.Zero)
									ppSignerCert = pSignerCert;
								else
									CertFreeCertificateContext(pSignerCert);
							}

							CertCloseStore(hMsgCertStore, CertCloseStoreFlags.CERT_CLOSE_STORE_NO_FLAG);
						}
						// Freed after the store is closed, since the lookup above read from this
						// buffer.
						CryptMemFree(pCertInfo);
					}

					// Reached when the message had no usable signer certificate; the callback
					// supplies DER certificate bytes, and a null return leaves the failure in
					// place.
					if (!fSignerCertFound && getSignerCertCallback != null)
					{
						byte[] certBlob = getSignerCertCallback();
						if (certBlob != null)
						{
							// Encoding value is 1 | 0x10000, i.e. X509 ASN plus PKCS#7 ASN.
							IntPtr pSignerCert = CertCreateCertificateContext(X509_CERT | (int)MessageEncodingType.PKCS_7_ASN_ENCODING, certBlob, certBlob.Length);
							if (pSignerCert != IntPtr.Zero)
							{
								fSignerCertFound = true;
								CERT_CONTEXT ctx = (CERT_CONTEXT)Marshal.PtrToStructure(pSignerCert, typeof(CERT_CONTEXT));
								fReturn = CryptMsgControl(hMsg, 0, CryptMessageControlType.CMSG_CTRL_VERIFY_SIGNATURE, ctx.pCertInfo);
								// A callback-supplied context is always released here and is never
								// returned through ppSignerCert.
								CertFreeCertificateContext(pSignerCert);
							}
						}
					}

					// Covers a missing signer info, a failed store open, a failed lookup and an
					// absent or unparsable callback certificate.
					if (!fSignerCertFound)
						SetLastError(CRYPT_E_NOT_FOUND);
				}
				// Runs for every handle that was opened, whether verification succeeded or not.
				CryptMsgClose(hMsg);
			}
			return fReturn;
		}

		/// <summary>
		/// Same detached-signature check, but the caller supplies the signer's certificate context;
		/// that context stays owned by the caller and is not freed here.
		/// </summary>
		public static Boolean CryptVerifyDetachedMessageSignature(
			ref CRYPT_VERIFY_MESSAGE_PARA pVerifyPara,
			UInt32 dwSignerIndex,
			Byte[] pbDetachedSignBlob,
			UInt32 cbDetachedSignBlob,
			UInt32 cToBeSigned,
			Byte[][] rgpbToBeSigned,
			UInt32[] rgcbToBeSigned,
			IntPtr pSignerCert)
		{
			Boolean fReturn = false;
			if ((pVerifyPara.dwMsgAndCertEncodingType & MessageEncodingType.PKCS_7_ASN_ENCODING) != MessageEncodingType.PKCS_7_ASN_ENCODING)
			{
				SetLastError(E_INVALIDARG);
				return false;
			}
			IntPtr hMsg = CryptMsgOpenToDecode(pVerifyPara.dwMsgAndCertEncodingType, MessageFlags.CMSG_DETACHED_FLAG, MessageType.CMSG_NONE, pVerifyPara.hCryptProv, IntPtr.Zero, IntPtr.Zero);
			if (hMsg != IntPtr.Zero)
			{
				fReturn = CryptMsgUpdate(hMsg, pbDetachedSignBlob, cbDetachedSignBlob, true);
				if (fReturn)
				{
					for (UInt32 i = 0; fReturn && i < cToBeSigned; i++)
						fReturn = CryptMsgUpdate(hMsg, rgpbToBeSigned[i], rgcbToBeSigned[i], i == (cToBeSigned - 1) ? true : false);
				}
				if (fReturn)
				{
					fReturn = false;
					// Without a certificate no verification is attempted, and the method returns
					// false with CRYPT_E_NOT_FOUND recorded.
					if (pSignerCert != IntPtr.Zero)
					{
						CERT_CONTEXT ctx = (CERT_CONTEXT)Marshal.PtrToStructure(pSignerCert, typeof(CERT_CONTEXT));
						fReturn = CryptMsgControl(hMsg, 0, CryptMessageControlType.CMSG_CTRL_VERIFY_SIGNATURE, ctx.pCertInfo);
					}
					else
						SetLastError(CRYPT_E_NOT_FOUND);
				}
				CryptMsgClose(hMsg);
			}
			return fReturn;
		}

		/// <summary>
		/// Returns the DER bytes of signer signerIndex's certificate as found inside the encoded
		/// message, or null if decoding, the signer info, the store or the lookup fails; a null
		/// signature throws when its length is read.
		/// </summary>
		public static Byte[] CryptGetSignerCertificate(uint signerIndex, byte[] signature)
		{
			IntPtr pvMsg = IntPtr.Zero;
			byte[] signerCert = null;
			CRYPT_VERIFY_MESSAGE_PARA verifyPara = new CRYPT_VERIFY_MESSAGE_PARA();
			verifyPara.cbSize = Marshal.SizeOf(typeof(CRYPT_VERIFY_MESSAGE_PARA));
			verifyPara.dwMsgAndCertEncodingType = MessageEncodingType.PKCS_7_ASN_ENCODING | MessageEncodingType.X509_ASN_ENCODING;
			verifyPara.hCryptProv = IntPtr.Zero;
			verifyPara.pfnGetSignerCertificate = IntPtr.Zero;
			verifyPara.pvGetArg = IntPtr.Zero;

			// Opened without the detached flag, so the whole encoded message is supplied in the
			// single update below.
			pvMsg = CryptMsgOpenToDecode(verifyPara.dwMsgAndCertEncodingType, 0, MessageType.CMSG_NONE, verifyPara.hCryptProv, IntPtr.Zero, IntPtr.Zero);
			if (pvMsg != IntPtr.Zero)
			{
				try
				{
					if (CryptMsgUpdate(pvMsg, signature, (uint)signature.Length, true))
					{
						IntPtr pCertInfo = CRYPT_GetSignerCertInfoFromMsg(pvMsg, signerIndex);
						if (pCertInfo != IntPtr.Zero)
						{
							try
							{
								IntPtr pvMessageStore = CertOpenStore(CertOpenStoreProvider.CERT_STORE_PROV_MSG,
								verifyPara.dwMsgAndCertEncodingType, verifyPara.hCryptProv, Crypt32.CertOpenStoreFlags.CERT_STORE_NO_FLAGS, pvMsg);
								if (pvMessageStore != IntPtr.Zero)
								{
									try
									{
										IntPtr pSignerCert = CRYPT_GetSignerCertificate(pvMsg, verifyPara,
										pCertInfo, pvMessageStore);
										if (pSignerCert != IntPtr.Zero)
										{
											try
											{
												// The bytes are copied into managed memory before
												// the finally block frees the context they belong
												// to.
												CERT_CONTEXT ctx = (CERT_CONTEXT)Marshal.PtrToStructure(pSignerCert, typeof(CERT_CONTEXT));
												signerCert = new byte[ctx.cbCertEncoded];
												Marshal.Copy(ctx.pbCertEncoded, signerCert, 0, (int)ctx.cbCertEncoded);
											}
											finally
											{
												CertFreeCertificateContext(pSignerCert);
											}

										}
									}
									finally
									{
										CertCloseStore(pvMessageStore, CertCloseStoreFlags.CERT_CLOSE_STORE_NO_FLAG);
									}
								}
							}
							finally
							{
								CryptMemFree(pCertInfo);
							}
						}
					}
				}
				finally
				{
					CryptMsgClose(pvMsg);
				}
			}
			return signerCert;
		}

		/// <summary>
		/// Finds the certificate whose issuer and serial number match the CERT_INFO at pSignerId;
		/// pvGetArg takes no part in the lookup.
		/// </summary>
		private static IntPtr CRYPT_DefaultGetSignerCertificate(IntPtr pvGetArg, Crypt32.MessageEncodingType dwCertEncodingType, IntPtr pSignerId, IntPtr hMsgCertStore)
		{
			return CertFindCertificateInStore(hMsgCertStore, dwCertEncodingType, 0, CERT_FIND_SUBJECT_CERT, pSignerId, IntPtr.Zero);
		}

		/// <summary>
		/// Resolves the signer through the default issuer-and-serial lookup in the message store;
		/// msg is not read.
		/// </summary>
		private static IntPtr CRYPT_GetSignerCertificate(IntPtr msg, Crypt32.CRYPT_VERIFY_MESSAGE_PARA verifyPara, IntPtr certInfo, IntPtr store)
		{
			return CRYPT_DefaultGetSignerCertificate(verifyPara.pvGetArg, verifyPara.dwMsgAndCertEncodingType, certInfo, store);
		}

		/// <summary>
		/// Returns a CryptMemAlloc buffer holding the signer's CERT_INFO that the caller must free
		/// with CryptMemFree, or IntPtr.Zero on any failure.
		/// </summary>
		private static IntPtr CRYPT_GetSignerCertInfoFromMsg(IntPtr msg, UInt32 dwSignerIndex)
		{
			IntPtr pCertInfo = IntPtr.Zero;
			UInt32 dwSize = 0;
			// First call passes no buffer and only learns the size needed in dwSize.
			if (CryptMsgGetParam(msg, Crypt32.CryptMessageParamType.CMSG_SIGNER_CERT_INFO_PARAM, dwSignerIndex, IntPtr.Zero, ref dwSize))
			{
				pCertInfo = CryptMemAlloc(dwSize);
				if (pCertInfo != IntPtr.Zero)
				{
					// If the fill call fails, the buffer is freed here so a failed lookup never
					// leaves an allocation behind.
					if (!Crypt32.CryptMsgGetParam(msg, Crypt32.CryptMessageParamType.CMSG_SIGNER_CERT_INFO_PARAM, dwSignerIndex, pCertInfo, ref dwSize))
					{
						CryptMemFree(pCertInfo);
						pCertInfo = IntPtr.Zero;
					}
				}
			}
			return pCertInfo;
		}

		/// <summary>
		/// Get certificate public key RSA parameters
		/// </summary>
		public static void GetCertPublicKey(x509cert cert, out RSAParameters rsaKeyParams)
		{
			// Fills rsaKeyParams with a big-endian modulus and exponent, throwing
			// CryptographicException when the key cannot be decoded as an RSA public key.
			rsaKeyParams = new RSAParameters();
			Byte[] publicKeyByteArray = null;
			// Encoded public key bits from the certificate, which CryptDecodeObjectEx parses
			// below.
			Byte[] publicKeyBytes = cert.GetPublicKey();
			Byte[] modulus = null;
			Byte[] exponent = null;
			try
			{
				// Two-call pattern: the size query leaves the needed byte count here, and the
				// buffer allocated from it is passed in the second call.
				UInt32 cbStructInfo = 0;
				// Call once to get the buffer size.
				if (CryptDecodeObjectEx(X509_CERT | (UInt32)Crypt32.MessageEncodingType.PKCS_7_ASN_ENCODING, (IntPtr)RSA_CSP_PUBLICKEYBLOB,
					publicKeyBytes, (UInt32)publicKeyBytes.Length, (UInt32)0, (IntPtr)0, null, ref cbStructInfo))
				{
				}
				else
				{
					throw new CryptographicException("CryptDecodeObject");
				}

				// Sized exactly as crypt32 reported, so it holds the 20-byte header followed by
				// the modulus.
				publicKeyByteArray = new Byte[(cbStructInfo)];

				// Now decode the public key.
				if (!CryptDecodeObjectEx(X509_CERT | (UInt32)Crypt32.MessageEncodingType.PKCS_7_ASN_ENCODING, (IntPtr)RSA_CSP_PUBLICKEYBLOB,
					publicKeyBytes, (UInt32)publicKeyBytes.Length, (UInt32)0,
					(IntPtr)0, publicKeyByteArray, ref cbStructInfo))
				{
					throw new CryptographicException("CryptDecodeObject");
				}
			}
			catch (Exception ex)
			{
				String msg = ex.Message;
				throw ex;
			}

			// public key headers for the blob
			PUBKEYBLOBHEADERS pubkeyblobheaders = new PUBKEYBLOBHEADERS();
			// Sequential layout without padding gives 1+1+2+4+4+4+4 = 20 bytes, which is also
			// where the modulus starts.
			Int32 sizeofPubkeyblobheaders = Marshal.SizeOf(pubkeyblobheaders);
			IntPtr ppublickeyblobheaders = Marshal.AllocHGlobal(sizeofPubkeyblobheaders);
			// Stages the header bytes in unmanaged memory so PtrToStructure can read them as
			// PUBKEYBLOBHEADERS.
			Marshal.Copy(publicKeyByteArray, 0, ppublickeyblobheaders, sizeofPubkeyblobheaders);
			pubkeyblobheaders = (PUBKEYBLOBHEADERS)Marshal.PtrToStructure(ppublickeyblobheaders, typeof(PUBKEYBLOBHEADERS));
			Marshal.FreeHGlobal(ppublickeyblobheaders);

			// On a little-endian machine the exponent 65537 yields 01 00 01 00, and reversing
			// gives 00 01 00 01; the leading zero byte is kept.
			byte[] pubexp = BitConverter.GetBytes(pubkeyblobheaders.pubexp);
			Array.Reverse(pubexp);
			exponent = pubexp;

			// Bit length becomes a byte count, so 2048 bits gives a modulus of 256 bytes read from
			// offset 20.
			int modulusLength = (int)pubkeyblobheaders.bitlen / 8;
			byte[] modulusBytes = new Byte[modulusLength];
			Array.Copy(publicKeyByteArray, sizeofPubkeyblobheaders, modulusBytes, 0, modulusLength);
			// The blob stores the modulus least-significant byte first, while RSAParameters
			// expects most-significant first.
			Array.Reverse(modulusBytes);
			modulus = modulusBytes;
			rsaKeyParams.Modulus = modulus;
			rsaKeyParams.Exponent = exponent;
		}
	}
}
