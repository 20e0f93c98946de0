using System;
using TorriBex.Utility;

namespace TorriBex.Data.Certificates
{
    /// <summary>
    /// Represents certificate meta data.
    /// </summary>
    public class X509Metadata
    {
        private DateTime notBefore;
        private Guid uid;
        private DateTime notAfter;
        private CertStore store;
        private string issuerDN;
        private string subjectDN;
        private string serialNumber;

        /// <summary>
        /// Initializes a new instance of the <see cref="X509Metadata"/> class.
        /// </summary>
        /// <param name="id">The certificate metadata id.</param>
        /// <param name="rawData">The raw certificate data.</param>
        public X509Metadata(Guid id, byte[] rawData)
        {
            // Throws if rawData is not a readable certificate, before any field is set.
            var certParser = new Org.BouncyCastle.X509.X509CertificateParser();
            var cert = certParser.ReadCertificate(rawData);

            this.File = rawData;
            // The id is set on the field, not through CertId, so ModifiedOn is not touched before
            // the timestamps below are set.
            this.uid = id;
            this.issuerDN = cert.IssuerDN.ToString();
            this.notAfter = cert.NotAfter;
            this.notBefore = cert.NotBefore;
            // A certificate is filed as Intermediate unless it turns out to be self-issued below.
            this.store = CertStore.Intermediate;

            // An empty issuer or an issuer equal to the subject marks the certificate as a root.
            // This compares names only and does not check the signature.
            if (string.IsNullOrEmpty(cert.IssuerDN.ToString()) == true || cert.IssuerDN.Equivalent(cert.SubjectDN))
            {
                this.store = CertStore.Root;
            }

            this.subjectDN = cert.SubjectDN.ToString();
            this.serialNumber = cert.SerialNumber.ToString();
            DateTime now = DateTime.UtcNow;
            this.CreatedOn = now;
            this.ModifiedOn = now;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="X509Metadata"/> class.
        /// </summary>
        public X509Metadata()
        {
            // The parameterless form gets a new id and the Personal store, with both validity
            // dates set to now.
            this.CertId = Guid.NewGuid();
            DateTime now = DateTime.UtcNow;
            this.store = CertStore.Personal;
            this.CreatedOn = now;
            this.ModifiedOn = now;
            this.notAfter = now;
            this.notBefore = now;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="X509Metadata"/> class.
        /// </summary>
        /// <param name="data">The metadata to copy.</param>
        public X509Metadata(X509Metadata data)
        {
            // Copies the fields directly so ModifiedOn is copied as is instead of being reset by
            // the setters. File is copied by reference, so both objects share the same byte array.
            this.uid = data.uid;
            this.issuerDN = data.issuerDN;
            this.notAfter = data.notAfter;
            this.notBefore = data.notBefore;
            this.store = data.store;
            this.subjectDN = data.subjectDN;
            this.serialNumber = data.SerialNumber;
            this.CreatedOn = data.CreatedOn;
            this.ModifiedOn = data.ModifiedOn;
            this.File = data.File;
        }

        /// <summary>
        /// Gets or sets the certificate metadata id.
        /// </summary>
        public Guid CertId
        {
            get
            {
                return this.uid;
            }
            set
            {
                this.uid = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets or sets the subject DN.
        /// </summary>
        public string SubjectDN
        {
            get
            {
                return this.subjectDN;
            }
            set
            {
                this.subjectDN = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets or sets the issuer DN.
        /// </summary>
        public string IssuerDN
        {
            get
            {
                return this.issuerDN;
            }
            set
            {
                this.issuerDN = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets or sets the serial number.
        /// </summary>
        public string SerialNumber
        {
            get
            {
                return this.serialNumber;
            }
            set
            {
                this.serialNumber = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets or sets the certificate location store.
        /// </summary>
        public CertStore Store
        {
            get
            {
                return this.store;
            }
            set
            {
                this.store = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets or sets the not after date.
        /// </summary>
        public DateTime NotAfter
        {
            get
            {
                return this.notAfter;
            }
            set
            {
                this.notAfter = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets or sets the not before date.
        /// </summary>
        public DateTime NotBefore
        {
            get
            {
                return this.notBefore;
            }
            set
            {
                this.notBefore = value;
                this.ModifiedOn = DateTime.UtcNow;
            }
        }

        /// <summary>
        /// Gets or sets the date and time the certificate was added to the database.
        /// </summary>
        public DateTime CreatedOn
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the date and time of the last certificate update.
        /// </summary>
        public DateTime ModifiedOn
        {
            get;
            set;
        }

        /// <summary>
        /// Gets the certificate file.
        /// </summary>
        public byte[] File
        {
            get;
            set;
        }
    }
}
