/*
 * Managed copies of the Windows CryptoAPI chain, revocation and CRL structures, plus the trust
 * flag sets, for reading native results with Marshal.PtrToStructure. A chain context points to
 * simple chains, each simple chain points to its elements, and each element points to its
 * certificate and, optionally, its revocation info. Field order and widths must match the native
 * declarations exactly, because sequential layout maps each field by position.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Security.Cryptography.X509Certificates;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine.CAPI
{
    /// <summary>
    /// rgpChain is an array of cChain pointers, each to a CERT_SIMPLE_CHAIN, so reading it means
    /// stepping IntPtr.Size bytes per entry and dereferencing each.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CERT_CHAIN_CONTEXT
    {
        internal uint cbSize;
        internal CERT_TRUST_STATUS TrustStatus;
        internal uint cChain;
        internal IntPtr rgpChain;
        internal uint cLowerQualityChainContext;
        internal IntPtr rgpLowerQualityChainContext;
        internal uint fHasRevocationFreshnessTime;
        internal uint dwRevocationFreshnessTime;
    }

    /// <summary>
    /// pCertContext is a native CERT_CONTEXT pointer; pRevocationInfo, when non-zero, points to a
    /// CERT_REVOCATION_INFO.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CERT_CHAIN_ELEMENT
    {
        internal uint cbSize;
        internal IntPtr pCertContext;
        internal CERT_TRUST_STATUS TrustStatus;
        internal IntPtr pRevocationInfo;
        internal IntPtr pIssuanceUsage;
        internal IntPtr pApplicationUsage;
        internal IntPtr pwszExtendedErrorInfo;
    }

    /// <summary>
    /// Bits combine by OR, and CERT_TRUST_NO_ERROR means no bit is set, so test a single error with
    /// a mask rather than equality; for example, 0x00000005 holds both IS_NOT_TIME_VALID and
    /// IS_REVOKED.
    /// </summary>
    [Flags]
    internal enum CERT_TRUST_ERROR_STATUS
    {
        CERT_TRUST_NO_ERROR = 0x00000000,
        CERT_TRUST_IS_NOT_TIME_VALID = 0x00000001,
        CERT_TRUST_IS_REVOKED = 0x00000004,
        CERT_TRUST_IS_NOT_SIGNATURE_VALID = 0x00000008,
        CERT_TRUST_IS_NOT_VALID_FOR_USAGE = 0x00000010,
        CERT_TRUST_IS_UNTRUSTED_ROOT = 0x00000020,
        CERT_TRUST_REVOCATION_STATUS_UNKNOWN = 0x00000040,
        CERT_TRUST_IS_CYCLIC = 0x00000080,
        CERT_TRUST_INVALID_EXTENSION = 0x00000100,
        CERT_TRUST_INVALID_POLICY_CONSTRAINTS = 0x00000200,
        CERT_TRUST_INVALID_BASIC_CONSTRAINTS = 0x00000400,
        CERT_TRUST_INVALID_NAME_CONSTRAINTS = 0x00000800,
        CERT_TRUST_HAS_NOT_SUPPORTED_NAME_CONSTRAINT = 0x00001000,
        CERT_TRUST_HAS_NOT_DEFINED_NAME_CONSTRAINT = 0x00002000,
        CERT_TRUST_HAS_NOT_PERMITTED_NAME_CONSTRAINT = 0x00004000,
        CERT_TRUST_HAS_EXCLUDED_NAME_CONSTRAINT = 0x00008000,
        CERT_TRUST_IS_OFFLINE_REVOCATION = 0x01000000,
        CERT_TRUST_NO_ISSUANCE_CHAIN_POLICY = 0x02000000,
        CERT_TRUST_IS_EXPLICIT_DISTRUST = 0x04000000,
        CERT_TRUST_HAS_NOT_SUPPORTED_CRITICAL_EXT = 0x08000000,
        CERT_TRUST_HAS_WEAK_SIGNATURE = 0x00100000
    }

    /// <summary>
    /// Informational bits, also combined by OR; they describe how an issuer matched and do not mark
    /// a failure.
    /// </summary>
    [Flags]
    internal enum CERT_TRUST_INFO_STATUS
    {
        CERT_TRUST_HAS_EXACT_MATCH_ISSUER = 0x00000001,
        CERT_TRUST_HAS_KEY_MATCH_ISSUER = 0x00000002,
        CERT_TRUST_HAS_NAME_MATCH_ISSUER = 0x00000004,
        CERT_TRUST_IS_SELF_SIGNED = 0x00000008,
        CERT_TRUST_HAS_PREFERRED_ISSUER = 0x00000100,
        CERT_TRUST_HAS_ISSUANCE_CHAIN_POLICY = 0x00000400,
        CERT_TRUST_HAS_VALID_NAME_CONSTRAINTS = 0x00000400,
        CERT_TRUST_IS_PEER_TRUSTED = 0x00000800,
        CERT_TRUST_HAS_CRL_VALIDITY_EXTENDED = 0x00001000,
        CERT_TRUST_IS_FROM_EXCLUSIVE_TRUST_STORE = 0x00002000,
        CERT_TRUST_IS_COMPLEX_CHAIN = 0x00010000,
        CERT_TRUST_IS_CA_TRUSTED = 0x00004000
    }

    /// <summary>
    /// Points to cbData bytes of an encoded name held in native memory, which must be copied out
    /// with Marshal.Copy before managed code can use them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CERT_NAME_BLOB
    {
        internal uint cbData;
        internal IntPtr pbData;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CERT_PUBLIC_KEY_INFO
    {
        internal CRYPT_ALGORITHM_IDENTIFIER Algorithm;
        internal CRYPT_BIT_BLOB PublicKey;
    }

    /// <summary>
    /// Reached through CERT_REVOCATION_INFO.pCrlInfo; fDeltaCrlEntry tells whether pCrlEntry lies
    /// in the delta CRL rather than the base CRL.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CERT_REVOCATION_CRL_INFO
    {
        internal uint cbSize;
        internal IntPtr pBaseCRLContext;
        internal IntPtr pDeltaCRLContext;
        internal IntPtr pCrlEntry;
        internal uint fDeltaCrlEntry;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CERT_REVOCATION_INFO
    {
        internal uint cbSize;
        internal uint dwRevocationResult;
        /// <summary>
        /// MarshalAs LPStr overrides the struct's Unicode CharSet, so this OID is read as a
        /// single-byte string.
        /// </summary>
        [MarshalAs(UnmanagedType.LPStr)] internal string pszRevocationOid;
        internal IntPtr pvOidSpecificInfo;
        internal int fHasFreshnessTime;
        internal uint dwFreshnessTime;
        internal IntPtr pCrlInfo;
    }

    /// <summary>
    /// The cElement pointers at rgpElement are ordered from the end certificate towards the root.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CERT_SIMPLE_CHAIN
    {
        internal uint cbSize;
        internal CERT_TRUST_STATUS TrustStatus;
        internal uint cElement;
        internal IntPtr rgpElement;
        internal IntPtr pTrustListInfo;
        internal uint fHasRevocationFreshnessTime;
        internal uint dwRevocationFreshnessTime;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CERT_TRUST_STATUS
    {
        internal CERT_TRUST_ERROR_STATUS dwErrorStatus;
        internal CERT_TRUST_INFO_STATUS dwInfoStatus;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CRL_CONTEXT
    {
        internal uint dwCertEncodingType;
        internal IntPtr pbCrlEncoded;
        internal uint cbCrlEncoded;
        internal IntPtr pCrlInfo;
        internal IntPtr hCertStore;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CRL_INFO
    {
        internal uint dwVersion;
        internal CRYPT_ALGORITHM_IDENTIFIER SignatureAlgorithm;
        internal CERT_NAME_BLOB Issuer;
        /// <summary>
        /// FILETIME counts 100-nanosecond intervals since 1601 UTC, split into two 32-bit halves;
        /// join the high and low parts before calling DateTime.FromFileTimeUtc.
        /// </summary>
        internal System.Runtime.InteropServices.ComTypes.FILETIME ThisUpdate;
        internal System.Runtime.InteropServices.ComTypes.FILETIME NextUpdate;
        /// <summary>
        /// rgCRLEntry holds cCRLEntry entry structs stored inline, not pointers.
        /// </summary>
        internal uint cCRLEntry;
        internal IntPtr rgCRLEntry;
        internal uint cExtension;
        internal IntPtr rgExtension;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CRYPT_ALGORITHM_IDENTIFIER
    {
        [MarshalAs(UnmanagedType.LPStr)] internal string pszObjId;
        internal CRYPT_OBJID_BLOB Parameters;
    }

    /// <summary>
    /// This struct has no StructLayout attribute, but C# structs default to sequential layout, so
    /// it still marshals in field order.
    /// </summary>
    internal struct CRYPT_BIT_BLOB
    {
        public uint cbData;
        public IntPtr pbData;
        public uint cUnusedBits;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CRYPT_INTEGER_BLOB
    {
        internal uint cbData;
        internal IntPtr pbData;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct CRYPT_OBJID_BLOB
    {
        internal uint cbData;
        internal IntPtr pbData;
    }
}
