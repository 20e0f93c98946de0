using System;
using System.Collections.Generic;
using CompactFormatter.Attributes;
using Evsator.Application.Framework.DoorControl;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// The configuration the server hands to its clients, stored as "ClientConfiguration".
    /// </summary>
    public class ClientConfigurationObject : IClientConfiguration
    {
        [NotSerialized]
        private IConfigurationSerializer _configSerializer;

        public IConfigurationSerializer ConfigSerializer
        {
            get { return _configSerializer; }
            set { _configSerializer = value; }
        }

        public bool SendAuditRecordToServer { get; set; }
        public bool UsePin { get; set; } = true;
        public ICardOptions CardOptions { get; set; } = new DefaultCardOptions();
        public int TwicMode { get; set; }
        public bool LookupTwicPersonData { get; set; }
        public bool RequirePersonData { get; set; }
        public bool VerifyFingerprintImage { get; set; }
        public bool LimitFingerprintMatchRetries { get; set; }
        public int FingerprintMatchRetries { get; set; } = 3;
        public bool ReadPivCert { get; set; }
        public bool EnableCertificateHandling { get; set; }
        public bool CheckOptionalCertificates { get; set; }
        public bool CheckSigningCertificates { get; set; }
        public bool PromptForRegistration { get; set; }
        public IDoorControlOptions DoorControlOptions { get; set; }
        public ICollection<IReaderFormat> DoorControlFormats { get; } = new List<IReaderFormat>();
        public ICollection<IUser> Users { get; } = new List<IUser>();
        public ICollection<IUserField> UserFields { get; set; } = new List<IUserField>();
        public ICollection<IBlacklistPluginConfiguration> ConfiguredBlacklistPlugins { get; set; } = new List<IBlacklistPluginConfiguration>();
        public ICollection<Pair> BlacklistConfigurationObjects { get; set; } = new List<Pair>();
        public ICollection<Pair> CardTemplates { get; set; } = new List<Pair>();
        public ICollection<IAccessRight> AccessRights { get; set; } = new List<IAccessRight>();
        public bool SendLogs { get; set; }
        public bool SendFiles { get; set; }
        public IList<String> Directories { get; set; } = new List<String>();
        public IUserTitle UserTitle { get; set; }

        public void Save()
        {
            _configSerializer.Set("ClientConfiguration", this);
        }
    }
}
