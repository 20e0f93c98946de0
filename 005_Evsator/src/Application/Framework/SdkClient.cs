/*
 * Holds settings for one SDK client as plain get/set properties. Most of them start from the
 * defaults in the field initializers, and the rest start at null or false. A copy constructor
 * builds a new instance from any ISdkClient. Every setting is a value type or a string, so a copy
 * shares nothing mutable with its source.
 */
using System;
using System.Reflection;

namespace Evsator.Application.Framework
{
    [Obfuscation]
    public class SdkClient : ISdkClient
    {
        #region Member Variables
        /// <summary>
        /// These fields have no initializers, so a new instance has null description, IP address
        /// and encryption key, and both passage flags false.
        /// </summary>
        private string _description;
        private string _ipAddress;
        private bool _isJavelin;
        private bool _passageEnabled;
        private bool _passageEncryptionEnabled;
        private string _passageEncryptionKey;
        #endregion

        #region Property Definitions
        public int AssuranceProfile
        {
            get { return _assuranceProfile; }
            set { _assuranceProfile = value; }
        }

        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }

        public string IPAddress
        {
            get { return _ipAddress; }
            set { _ipAddress = value; }
        }

        public bool IsJavelin
        {
            get { return _isJavelin; }
            set { _isJavelin = value; }
        }

        public string PACS
        {
            get { return _pacs; }
            set { _pacs = value; }
        }

        public uint PassageDelay
        {
            get { return _passageDelay; }
            set { _passageDelay = value; }
        }

        public bool PassageEnabled
        {
            get { return _passageEnabled; }
            set { _passageEnabled = value; }
        }

        /// <summary>
        /// Is passage encryption enabled for a reader?
        /// When false, setting the passageEncryptionKey is possible,
        /// but it is not encrypting the data until you set this boolean to true.
        /// </summary>
        public bool PassageEncryptionEnabled
        {
            get { return _passageEncryptionEnabled; }
            set { _passageEncryptionEnabled = value; }
        }

        /// <summary>
        /// encryption key to be set if passage encryption enabled
        /// </summary>
        public string PassageEncryptionKey
        {
            get { return _passageEncryptionKey; }
            set { _passageEncryptionKey = value; }
        }

        public string PassageIPAddress
        {
            get { return _passageIPAddress; }
            set { _passageIPAddress = value; }
        }

        public ushort PassagePort
        {
            get { return _passagePort; }
            set { _passagePort = value; }
        }

        public string PivWiegandFormat
        {
            get { return _pivWiegandFormat; }
            set { _pivWiegandFormat = value; }
        }

        public int Readers
        {
            get { return _readers; }
            set { _readers = value; }
        }

        public string UuidWiegandFormat
        {
            get { return _uuidWiegandFormat; }
            set { _uuidWiegandFormat = value; }
        }

        #endregion

        #region Private Instance Variables
        private int _assuranceProfile = 1;
        private string _pacs = String.Empty;
        private uint _passageDelay = 1;
        private string _passageIPAddress = "127.0.0.1";
        private ushort _passagePort = 10001;
        private string _pivWiegandFormat = "200-bit";
        private int _readers = 1;
        private string _uuidWiegandFormat = "128-bit UUID";
        #endregion

        #region ctor
        public SdkClient()
        {
        }

        /// <summary>
        /// Copies every one of the fourteen properties from other. A null source leaves the
        /// defaults from the field initializers in place instead of throwing.
        /// </summary>
        public SdkClient(ISdkClient other)
        {
            if (other != null)
            {
                // need to copy all the properties
                this.AssuranceProfile = other.AssuranceProfile;
                this.Description = other.Description;
                this.IPAddress = other.IPAddress;
                this.IsJavelin = other.IsJavelin;
                this.PACS = other.PACS;
                this.PassageDelay = other.PassageDelay;
                this.PassageEnabled = other.PassageEnabled;
                this.PassageEncryptionEnabled = other.PassageEncryptionEnabled;
                this.PassageEncryptionKey = other.PassageEncryptionKey;
                this.PassageIPAddress = other.PassageIPAddress;
                this.PassagePort = other.PassagePort;
                this.PivWiegandFormat = other.PivWiegandFormat;
                this.Readers = other.Readers;
                this.UuidWiegandFormat = other.UuidWiegandFormat;
            }
        }
        #endregion
    }
}
