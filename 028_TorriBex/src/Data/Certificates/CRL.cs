using System;
using TorriBex.Utility;

namespace TorriBex.Data.Certificates
{
    /// <summary>
    /// Represents a Certificate Revocation List (CRL).
    /// </summary>
    public class CRL
    {
        private string name;
        private byte[] rawCRL;
        private string issuer;

        private DateTime? nextUpdate;
        private DateTime thisUpdate;
        private string deltaOf;
        private string keyIdentifier;
        private string crlNumber;

        /// <summary>
        /// Initializes a new instance of the <see cref="CRL"/> class.
        /// </summary>
        /// <param name="rawData">Raw data.</param>
        public CRL(byte[] rawData)
        {
            DateTime now = DateTime.UtcNow;
            // The constructor argument is passed as true; reading rawData throws if it cannot be
            // parsed, before any field is set.
            var crlParser = new Org.BouncyCastle.X509.X509CrlParser(true);
            var crl = crlParser.ReadCrl(rawData);

            // Every instance gets a new id, even one built from the same CRL bytes.
            this.CRLId = Guid.NewGuid();
            this.IssuerDN = crl.IssuerDN.ToString();
            // NextUpdate is optional in a CRL, so it stays null when the list gives none.
            this.NextUpdate = (crl.NextUpdate != null) ? (DateTime?)crl.NextUpdate.Value : null;
            this.thisUpdate = crl.ThisUpdate;
            this.CRLFile = rawData;

            var crlNumberExtension = crl.GetExtensionValue(
                    new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.29.20"));

            if (crlNumberExtension != null)
            {
                var asn1CrlExtension = new Org.BouncyCastle.Asn1.Asn1InputStream(
                    crlNumberExtension.GetOctets());

                var crlNumberValue = asn1CrlExtension.ReadObject();
                // Any other ASN.1 type leaves crlNumber null instead of throwing.
                if (crlNumberValue is Org.BouncyCastle.Asn1.DerInteger)
                {
                    this.crlNumber = ((Org.BouncyCastle.Asn1.DerInteger)crlNumberValue).Value.ToString();
                }
            }

            var authorityKeyIdentifierExtension = crl.GetExtensionValue(
                new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.29.35"));

            if (authorityKeyIdentifierExtension != null)
            {
                var asn1AuthorityKeyIdentifierExtension = new Org.BouncyCastle.Asn1.Asn1InputStream(
                    authorityKeyIdentifierExtension.GetOctets());
                var authorityKeyIdentifier = Org.BouncyCastle.Asn1.X509.AuthorityKeyIdentifier.GetInstance(
                    asn1AuthorityKeyIdentifierExtension.ReadObject());

                this.keyIdentifier = authorityKeyIdentifier.GetKeyIdentifier().ToHexString();
            }

            var deltaIndicatorExtension = crl.GetExtensionValue(
                    new Org.BouncyCastle.Asn1.DerObjectIdentifier("2.5.29.27"));

            if (deltaIndicatorExtension != null)
            {
                var asn1DeltaIndicatorExtension = new Org.BouncyCastle.Asn1.Asn1InputStream(
                    deltaIndicatorExtension.GetOctets());
                var deltaIndicatorValue = asn1DeltaIndicatorExtension.ReadObject();

                // Only a DER integer sets deltaOf, and IsDelta depends on deltaOf being non-null.
                if (deltaIndicatorValue is Org.BouncyCastle.Asn1.DerInteger)
                {
                    this.deltaOf = ((Org.BouncyCastle.Asn1.DerInteger)deltaIndicatorValue).Value.ToString();
                }
            }

            // Set last because the property setters above also update ModifiedOn; this makes both
            // timestamps the same instant.
            this.CreatedOn = now;
            this.ModifiedOn = now;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CRL"/> class.
        /// This constructor is for serializers.
        /// </summary>
        public CRL()
        {
            this.CRLId = Guid.NewGuid();
            DateTime now = DateTime.UtcNow;
            this.CreatedOn = now;
            this.ModifiedOn = now;
            // Without a parsed CRL, ThisUpdate falls back to the creation time; NextUpdate stays
            // null.
            this.thisUpdate = now;
        }

        /// <summary>
        /// Gets or sets the CRL id.
        /// </summary>
        public Guid CRLId
        {
            get; set;
        }

        /// <summary>
        /// Gets a value indicating whether this CRL is a delta CRL.
        /// </summary>
        public bool IsDelta
        {
            get
            {
                // True only when the delta indicator was read or DeltaCrlNumber was set to a
                // non-null value.
                return this.deltaOf != null;
            }
        }

        /// <summary>
        /// Gets the number of the CRL for which this is a delta crl.
        /// </summary>
        public string DeltaCrlNumber
        {
            get
            {
                return this.deltaOf;
            }
            set
            {
                // ModifiedOn changes only on a real change here, while Name and the other plain
                // setters below update it on every assignment.
                if (this.deltaOf != value)
                {
                    this.deltaOf = value;
                    this.ModifiedOn = DateTime.UtcNow;
                }
            }
        }

        /// <summary>
        /// Gets the crl number of this crl.
        /// </summary>
        public string CrlNumber
        {
            get
            {
                return this.crlNumber;
            }
            set
            {
                if (this.crlNumber != value)
                {
                    this.crlNumber = value;
                    this.ModifiedOn = DateTime.UtcNow;
                }
            }
        }

        /// <summary>
        /// Gets the key identifier as specified by the CRL.
        /// </summary>
        public string KeyIdentifier
        {
            get
            {
                return this.keyIdentifier;
            }
            set
            {
                if (this.keyIdentifier != value)
                {
                    this.keyIdentifier = value;
                    this.ModifiedOn = DateTime.UtcNow;
                }
            }
        }

        /// <summary>
        /// Gets or sets the name of the CRL.
        /// </summary>
        /// <value>
        /// The CRL display name.
        /// </value>
        public string Name
        {
            get
            {
                return this.name;
            }
            set
            {
                this.name = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets the issuer DN.
        /// </summary>
        public string IssuerDN
        {
            get
            {
                return this.issuer;
            }
            set
            {
                this.issuer = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets the raw CRL file this revocation list was built with.
        /// </summary>
        public byte[] CRLFile
        {
            get
            {
                return this.rawCRL;
            }
            set
            {
                this.rawCRL = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Date and time at which the CRL began to be valid.
        /// </summary>
        public DateTime ThisUpdate
        {
            get
            {
                return this.thisUpdate;
            }
            set
            {
                this.thisUpdate = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Date and time at which the CRL will be considered expired.
        /// </summary>
        public DateTime? NextUpdate
        {
            get
            {
                return this.nextUpdate;
            }
            set
            {
                this.nextUpdate = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets the date and time the revocation list was added to the database.
        /// </summary>
        public DateTime CreatedOn
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the date and time of the last revocation list update.
        /// </summary>
        public DateTime ModifiedOn
        {
            get;
            set;
        }
    }
}
