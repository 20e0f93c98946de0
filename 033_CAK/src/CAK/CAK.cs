/*
 * Protocol Buffers message contracts, read and written with protobuf-net, for one exchange that
 * checks a PIV card certificate. A client sends PivCardAuthenticationRequest, whose certificate
 * TLV, nonce and signed nonce are raw byte fields. The server answers with
 * PivCardAuthenticationResponse, which carries a CertificateStatus and optional fascn bytes. Both
 * classes implement IExtensible, so fields with unknown numbers found while parsing are kept in a
 * per-instance extension object instead of being dropped.
 */
using System;
using ProtoBuf;
using System.ComponentModel;

namespace CAK
{
    /// <summary>
    /// Field numbers 1 to 3 form the wire contract; renumbering any of them breaks peers that still
    /// use the old numbers.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"PivCardAuthenticationRequest")]
    [global::System.Serializable]
    public class PivCardAuthenticationRequest : global::ProtoBuf.IExtensible
    {
        public PivCardAuthenticationRequest() {}
        
        private byte[] _pivCertificateTlv;
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"pivCertificateTlv", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [global::System.ComponentModel.DefaultValue(default(byte[]))]
        public byte[] pivCertificateTlv
        {
            get { return _pivCertificateTlv; }
            set { _pivCertificateTlv = value; }
        }
        private byte[] _nonce;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"nonce", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [global::System.ComponentModel.DefaultValue(default(byte[]))]
        public byte[] nonce
        {
            get { return _nonce; }
            set { _nonce = value; }
        }
        private byte[] _signedNonce;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name=@"signedNonce", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [global::System.ComponentModel.DefaultValue(default(byte[]))]
        public byte[] signedNonce
        {
            get { return _signedNonce; }
            set { _signedNonce = value; }
        }
        /// <summary>
        /// Holds fields with unknown numbers read off the wire; Extensible.GetExtensionObject
        /// creates it on demand when createIfMissing is true.
        /// </summary>
        private global::ProtoBuf.IExtension extensionObject;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
    }
  
    [global::ProtoBuf.ProtoContract(Name=@"PivCardAuthenticationResponse")]
    [global::System.Serializable]
    public class PivCardAuthenticationResponse : global::ProtoBuf.IExtensible
    {
        public PivCardAuthenticationResponse() {}
        
        /// <summary>
        /// Written as a varint (TwosComplement). VALID is both the declared default and the enum
        /// value 0, so a response whose field 1 is absent, including an empty message, reads back
        /// as VALID.
        /// </summary>
        private CertificateStatus _certificateStatus;
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name=@"certificateStatus", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        [global::System.ComponentModel.DefaultValue(CertificateStatus.VALID)]
        public CertificateStatus certificateStatus
        {
            get { return _certificateStatus; }
            set { _certificateStatus = value; }
        }
        /// <summary>
        /// Left null when no fascn was obtained; a null byte array is not written, so the field is
        /// then absent on the wire.
        /// </summary>
        private byte[] _fascn;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"fascn", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [global::System.ComponentModel.DefaultValue(default(byte[]))]
        public byte[] fascn
        {
            get { return _fascn; }
            set { _fascn = value; }
        }
        private global::ProtoBuf.IExtension extensionObject;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            { return global::ProtoBuf.Extensible.GetExtensionObject(ref extensionObject, createIfMissing); }
    }
    /// <summary>
    /// The Value in each ProtoEnum is the number that travels on the wire, so these numbers must
    /// match the peer's definition.
    /// </summary>
    [global::ProtoBuf.ProtoContract(Name=@"CertificateStatus")]
    public enum CertificateStatus
    {
            
        [global::ProtoBuf.ProtoEnum(Name=@"VALID", Value=0)]
        VALID = 0,
        [global::ProtoBuf.ProtoEnum(Name=@"INVALID", Value=1)]
        INVALID = 1,
        [global::ProtoBuf.ProtoEnum(Name=@"UNSUPPORTED_ALGORITHM", Value=2)]
        UNSUPPORTED_ALGORITHM = 2
    }
}
