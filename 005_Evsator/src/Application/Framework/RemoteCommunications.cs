/* RemoteCommunications.cs
 *
 * This module contains the classes necessary to communicate with the backend server.
 */
using System;
using System.IO;
using System.Collections.Generic;

using log4net;

using Evsator.Application.Framework.Config;
using Evsator.Protocol.Manager;
using Evsator.Application.Framework.DoorControl;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Each public method turns one call into one named request, sends it to the server and reads
    /// typed entries back from the reply. All of them go through the private SendMessage chain, so
    /// callers see a failed or missing reply as a RemoteCommunicationsException.
    /// </summary>
    class RemoteCommunications : IRemoteCommunications
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(RemoteCommunications));

        private readonly IApplicationFramework framework;
        /// <summary>
        /// Created once in the constructor and shared by every request; each request still gets its
        /// own client from it.
        /// </summary>
        private readonly IProtocolManager protocolManager;
        /// <summary>
        /// Turns objects into byte arrays for request parameters and turns reply entries back into
        /// objects; every method here uses this one instance for both directions.
        /// </summary>
        private readonly Serializer serializer = new Serializer();

        internal RemoteCommunications(IApplicationFramework framework)
        {
            this.framework = framework;
            // The protocol manager is bound to the license's system ID at construction, so
            // framework.LicenseController must be usable before this object is created.
            this.protocolManager = ProtocolManagerMain.Create(framework.LicenseController.SystemID);
        }

        /// <summary>
        /// Check for and retrieve a software update, if available.
        /// </summary>
        /// <returns>The file name of the update.  Null if no update available.</returns>
        public string CheckSoftwareUpdates(CommunicationsProgress progress)
        {
            // The fixed temp file is deleted first so that the existence check below can only
            // succeed for a file written by this call, not one left from an earlier run.
            string filename = Path.Combine(Path.GetTempPath(), "pivclasslatest.msi");
            if (File.Exists(filename))
                File.Delete(filename);

            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["handheld"] = false;
            parameters["version"] = AppFramework.ApplicationVersion;

            // Progress, if given, receives byte counts during the transfer. When an update is
            // sent, its installer bytes come back in the same reply.
            IProtocolMessage response = SendMessage("CheckSoftwareUpdates", parameters, progress);

            bool send = response.GetBoolean("SentUpdate");
            if (send)
                response.GetBytesToFile("SoftwareUpdate", filename);
            // Returns null both when the server sent no update and when it reported one but no
            // file ended up at the temp path.
            if (send && File.Exists(filename))
                return filename;
            else
                return null;
        }

        /// <summary>
        /// Update the configuration data from the server.
        /// </summary>
        public void UpdateConfiguration(CommunicationsProgress progress)
        {
            List<string> files;
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["handheld"] = false;

            IDictionary<string, string> sendfiles = new Dictionary<string, string>();
            String iconPath = AppFramework.ApplicationDirectory;
            // A separate round trip asks the server whether logs are wanted before the main
            // request is built; if that request fails it throws here, before anything else is
            // sent.
            bool shouldSendLog = SendMessage("ShouldSendLog").GetBoolean("SendLog");
            if (shouldSendLog && Directory.Exists(Path.Combine(iconPath, "logs")))
            {
                string[] fileArray = Directory.GetFiles(Path.Combine(iconPath, "logs"), "*.log");
                // Only the first *.log file that Directory.GetFiles returns is attached, under the
                // single key LogFile, because the break ends the loop after one entry. An empty
                // logs folder attaches nothing.
                foreach (string file in fileArray)
                {
                    sendfiles["LogFile"] = new FileInfo(file).FullName;
                    break;
                }
            }
            // The current local users are sent with the request; the user list in the reply later
            // replaces them.
            parameters["users"] = serializer.Serialize(framework.Configuration.Users);
            files = new List<string> { };
            // Builds a list of the files the client holds, as paths relative to DataDir. For
            // example DataDir\certs\root.cer is listed as certs\root.cer. A missing folder is
            // skipped and adds nothing.
            foreach (string clientFileDir in new string[] { "cache", "certs", "crls" })
            {
                string filesDir = Path.Combine(Directories.DataDir, clientFileDir);
                if (Directory.Exists(filesDir))
                {
                    foreach (string file in Directory.GetFiles(filesDir))
                    {
                        files.Add(Path.Combine(clientFileDir, Path.GetFileName(file)));
                    }
                }
            }
            parameters["ClientFiles"] = serializer.Serialize(files);
            // The log file and file list go to the main server with progress reporting. A failed
            // reply throws here, before any local setting is changed.
            IProtocolMessage response = SendMessage("ConfigurationData", parameters, sendfiles, progress);

            byte[] configBytes;
            try
            {
                // A reply without this entry is reported as a client/server version mismatch
                // instead of a raw KeyNotFoundException.
                configBytes = response.GetBytes("ClientConfiguration");
            }
            catch (KeyNotFoundException)
            {
                throw new RemoteCommunicationsException("The expected data was not returned from the server.\nPlease ensure that you are using the latest software versions on both the client and server.");
            }

            ClientConfigurationObject configData = serializer.Deserialize<ClientConfigurationObject>(configBytes);
            // Blacklist settings are stored one key at a time through Configuration.Set. Nothing
            // is cleared first, so keys missing from the reply keep their current values.
            foreach (Pair keyValuePair in configData.BlacklistConfigurationObjects)
            {
                framework.Configuration.Set(keyValuePair.Key, keyValuePair.Value);
            }
            framework.Configuration.SetBlacklistPlugins(configData.ConfiguredBlacklistPlugins);
            framework.Configuration.CardOptions = configData.CardOptions;

            framework.Configuration.FingerprintMatchRetries = configData.FingerprintMatchRetries;
            framework.Configuration.LimitFingerprintMatchRetries = configData.LimitFingerprintMatchRetries;
            framework.Configuration.VerifyFingerprintImage = configData.VerifyFingerprintImage;
            framework.Configuration.PromptForRegistration = configData.PromptForRegistration;
            framework.Configuration.EnableCertificateHandling = configData.EnableCertificateHandling;
            framework.Configuration.ReadPivCert = configData.ReadPivCert;

            // Each collection is cleared and refilled, so the server's list replaces the local one
            // instead of being merged into it. An empty list from the server leaves the local
            // collection empty.
            framework.Configuration.UserFields.Clear();
            foreach (IUserField field in configData.UserFields)
            {
                framework.Configuration.UserFields.Add(field);
            }

            framework.Configuration.SendAuditRecordToServer = configData.SendAuditRecordToServer;

            framework.Configuration.UserTitle = configData.UserTitle;
            framework.Configuration.AccessRights.Clear();
            foreach (IAccessRight right in configData.AccessRights)
            {
                framework.Configuration.AccessRights.Add(right);
            }

            framework.Configuration.TwicMode = configData.TwicMode;
            framework.Configuration.LookupTwicPersonData = configData.LookupTwicPersonData;

            framework.Configuration.RequirePersonData = configData.RequirePersonData;

            // Card templates are written to a folder under the application directory, which is
            // created on first use.
            String templatesDir = Path.Combine(AppFramework.ApplicationDirectory, "templates");
            if (!Directory.Exists(templatesDir))
            {
                log.DebugFormat("Card templates (templates) directory does not exist, creating... {0}.", templatesDir);
                Directory.CreateDirectory(templatesDir);
            }
            foreach (Pair templatePair in configData.CardTemplates)
            {
                // Each key becomes a file name, checked by CombineWithinDirectory so that it stays
                // inside the templates folder. FileMode.Create overwrites an existing template.
                // The value has to be a byte array, or the cast throws InvalidCastException.
                using (FileStream templateStream = File.Open(CombineWithinDirectory(templatesDir, templatePair.Key), FileMode.Create))
                {
                    templateStream.Write((byte[])templatePair.Value, 0, ((byte[])templatePair.Value).Length);
                }
            }
            // Users are replaced, not merged, with the list from the same reply.
            framework.Configuration.Users.Clear();
            foreach (IUser user in configData.Users)
                framework.Configuration.Users.Add(user);
            framework.Configuration.UsePin = configData.UsePin;

            framework.Configuration.DoorControlOptions = configData.DoorControlOptions;
            framework.Configuration.DoorControlFormats.Clear();
            foreach (IReaderFormat readerFormat in configData.DoorControlFormats)
                framework.Configuration.DoorControlFormats.Add(readerFormat);

            byte[] fileNamesData;
            try
            {
                // FileNames lists the other reply entries that are file payloads; each one is read
                // below under its own name with GetBytesToFile.
                fileNamesData = response.GetBytes("FileNames");
            }
            catch (KeyNotFoundException)
            {
                throw new RemoteCommunicationsException("The expected data was not returned from the server.\nPlease ensure that you are using the latest software versions on both the client and server.");
            }
            IList<string> fileNames = serializer.Deserialize<IList<string>>(fileNamesData);
            foreach (string fileName in fileNames)
            {
                // Each name is resolved against DataDir and rejected if it would land outside it.
                // The parent folder is created before writing, so nested names such as certs\x.cer
                // work.
                string writeName = CombineWithinDirectory(Directories.DataDir, fileName);

                try
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(writeName));
                    response.GetBytesToFile(fileName, writeName);
                }
                catch (Exception)
                {
                    // The retry is taken only when the OS major version is 6 and the file
                    // extension is .cer, compared in lower case. Every other failure is rethrown
                    // unchanged.
                    if (Environment.OSVersion.Version.Major == 6 && Path.GetExtension(writeName).ToLower() == ".cer")
                    {
                        // this is running on vista, retry in the VirtualStore location
                        writeName = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "VirtualStore"), writeName.Substring(3));
                        // Substring(3) drops a three-character drive root, so C:\Data\certs\a.cer
                        // becomes LocalApplicationData\VirtualStore\Data\certs\a.cer. If this
                        // retry also fails, the exception propagates.
                        Directory.CreateDirectory(Path.GetDirectoryName(writeName));
                        response.GetBytesToFile(fileName, writeName);
                    }
                    else
                    {
                        // non-vista, and this is a different error
                        throw;
                    }
                }
            }

            // LastSync and Save run only after every file has been written. If any earlier step
            // throws, the in-memory settings changed above stay unsaved.
            framework.Configuration.LastSync = DateTime.Now;
            framework.Configuration.Save();
        }

        /// <summary>
        /// Submit the card credentials to the backend server.
        /// </summary>
        /// <param name="credentials"></param>
        public void SubmitCredentials(ICardholderCredentials credentials)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            // The credentials object travels as one serialized byte-array parameter. Only the
            // success flag of the reply is checked.
            parameters["Credential"] = serializer.Serialize(credentials);
            SendMessage("SubmitCredentials", parameters);
        }

        public void SuspendCredential(string cardIdentifier)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["CardIdentifier"] = cardIdentifier;
            SendMessage("SuspendCredential", parameters);
        }

        /// <summary>
        /// Sends the same CardIdentifier as SuspendCredential, plus a PACSID.
        /// UnsuspendCredentialPACSOnly below sends the identical pair under a different message
        /// name.
        /// </summary>
        public void SuspendCredentialPACSOnly(string pacsId, string cardIdentifier)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["PACSID"] = pacsId;
            parameters["CardIdentifier"] = cardIdentifier;
            SendMessage("SuspendCredentialPACS", parameters);
        }

        public void UnsuspendCredentialPACSOnly(string pacsId, string cardIdentifier)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["PACSID"] = pacsId;
            parameters["CardIdentifier"] = cardIdentifier;
            SendMessage("UnsuspendCredentialPACS", parameters);
        }

        /// <summary>
        /// Validate the card credentials with the backend server.
        /// </summary>
        /// <param name="credentials"></param>
        public void ValidateCredentials(ICardholderCredentials credentials)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["Credential"] = serializer.Serialize(credentials);
            IProtocolMessage response = SendMessage("ValidateCredentials", parameters);
            // An empty FailedBlacklistsReason means the credentials passed. Any other value is
            // raised as a BlacklistVerificationException carrying that text. Server or transport
            // failures have already thrown inside SendMessage.
            if (response.GetString("FailedBlacklistsReason") != "")
                throw new BlacklistVerificationException(response.GetString("FailedBlacklistsReason"));
        }

        /// <summary>
        /// Validate a configuration with the backend server.
        /// </summary>
        /// <param name="assemblyName"></param>
        /// <param name="configData"></param>
        public void ValidateConfiguration(string assemblyName, IConfigData configData)
        {
            IDictionary<string, object> config = new Dictionary<string, object>();

            // Values are copied into a plain Dictionary so that the serializer gets a standard
            // type. Add throws ArgumentException if Keys yields the same key twice.
            foreach (string key in configData.Keys)
            {
                config.Add(key, configData.Get(key));
            }

            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["AssemblyName"] = assemblyName;
            parameters["ConfigData"] = serializer.Serialize(config);
            SendMessage("ValidateConfiguration", parameters);
        }

        /// <summary>
        /// Only the reply's success flag is used. A failed connection test reaches the caller as a
        /// RemoteCommunicationsException with the server's failure message.
        /// </summary>
        public void TestCredentialDbParameters(string provider, string connectionString, string reportsConnectionString)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["Provider"] = provider;
            parameters["ConnectionString"] = connectionString;
            parameters["ReportsConnectionString"] = reportsConnectionString;
            SendMessage("TestCredentialDatabaseParams", parameters);
        }

        /// <summary>
        /// Perform a handshake with the backend server.  This ensures the system ID is valid and the protocol is in sync.
        /// </summary>
        public void PerformHandshake()
        {
            // Verify that the protocol is operational
            SendMessage("Handshake");
        }

        public void UploadAuditSessions(IList<IAuditSession> sessions, CommunicationsProgress progress)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();

            // The whole list is serialized into one parameter and sent with progress reporting.
            parameters["AuditSessions"] = serializer.Serialize(sessions);

            SendMessage("UploadAuditSessions", parameters, progress);
        }

        public void PerformQuery(string query, out IList<IList<object>> results, out IList<string> columnNames)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["Query"] = query;

            IProtocolMessage message = SendMessage("DatabaseQuery", parameters);
            // Rows and column names come back as two separately serialized entries. Both out
            // values are assigned only after a successful reply; otherwise the method throws
            // before either is set.
            results = serializer.Deserialize<IList<IList<object>>>(message.GetBytes("QueryResults"));
            columnNames = serializer.Deserialize<IList<string>>(message.GetBytes("ColumnNames"));
        }

        public void GetPamActivity(IList<string> pamIds, out IList<IList<object>> results, out IList<string> columnNames)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["PAMIDs"] = serializer.Serialize(pamIds);

            IProtocolMessage message = SendMessage("GetPAMActivity", parameters);
            // Reads the same QueryResults and ColumnNames entries as PerformQuery, so the reply
            // has the same shape.
            results = serializer.Deserialize<IList<IList<object>>>(message.GetBytes("QueryResults"));
            columnNames = serializer.Deserialize<IList<string>>(message.GetBytes("ColumnNames"));
        }

        public IPersonData RetrievePersonData(string cardId, out ICollection<IAccessRightAssignment> accessRights, out ICollection<ICustomField> customFields)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();

            parameters["CardID"] = cardId;

            IProtocolMessage reply = SendMessage("GetPersonData", parameters);

            // Three entries are read from one reply. The out collections are assigned before the
            // person data itself is deserialized and returned.
            accessRights = serializer.Deserialize<ICollection<IAccessRightAssignment>>(reply.GetBytes("AccessRights"));
            customFields = serializer.Deserialize<ICollection<ICustomField>>(reply.GetBytes("CustomFields"));
            return serializer.Deserialize<IPersonData>(reply.GetBytes("PersonData"));
        }

        public ICollection<IAccessRight> RetrieveAccessRights(string pacsId)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["PACSID"] = pacsId;

            IProtocolMessage reply = SendMessage("GetAllAccessRights", parameters);

            return serializer.Deserialize<ICollection<IAccessRight>>(reply.GetBytes("AccessRights"));
        }

        /// <summary>
        /// Saves the specified privacy keys to the server.
        /// </summary>
        /// <param name="tpks">A dictionary mapping TWIC FASCN's with Trusted Privacy Keys.</param>
        public void SaveMultipleTpks(IDictionary<string, ITwicPrivacyKey> tpks)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["TPKs"] = serializer.Serialize(tpks);
            SendMessage("UploadMultipleTPKs", parameters);
        }

        public DateTime RetrieveCacheDatabase(DateTime lastSync, string dbFile, string changesDbFile, CommunicationsProgress progress)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            // The buffer is sized from the key file's length, filled from that file and sent as
            // raw bytes in the Key parameter.
            byte[] key = new byte[(new FileInfo(AppFramework.MainKeyFile)).Length];
            using (FileStream stream = File.OpenRead(AppFramework.MainKeyFile))
            {
                stream.Read(key, 0, key.Length);
            }
            parameters["Key"] = key;
            parameters["DownloadPersonData"] = true;
            // LastSync goes as a DateTime parameter, and DownloadPersonData is always true from
            // this method.
            parameters["LastSync"] = lastSync;

            IProtocolMessage response = SendMessage("RetrieveCacheDatabase", parameters, progress);
            // Both database payloads are written to the paths the caller passed in, before the
            // returned timestamp is read.
            response.GetBytesToFile("DatabaseFile", dbFile);
            
            response.GetBytesToFile("ChangesDb", changesDbFile);
            
            try
            {
                // If the reply's LastSync cannot be read, the local current time is returned
                // instead. Once both files are written, the caller therefore always gets a
                // timestamp.
                return response.GetDateTime("LastSync");
            }
            catch (Exception)
            {
                return DateTime.Now;
            }

        }

        public ICollection<IClient> RetrieveClients()
        {
            IProtocolMessage response = SendMessage("RetrieveClients");
            // The reply is read under the key clients, written in lower case here.
            return serializer.Deserialize<ICollection<IClient>>(response.GetBytes("clients"));
        }

        public void AddClient(IClient client)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["Client"] = serializer.Serialize(client);

            SendMessage("AddClient", parameters);
        }

        public void DeleteClient(string systemId)
        {
            IDictionary<string, object> parameters = new Dictionary<string, object>();
            parameters["SystemID"] = systemId;

            SendMessage("RemoveClient", parameters);
        }

        public byte[] GetServerKey(string systemId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("SystemID", systemId);

            // Returns the PublicKey bytes as received, without deserializing them.
            return SendMessage("GetPublicKey", parameters).GetBytes("PublicKey");
        }

        public bool SubmitEncryptedCredentials(string systemId, byte[] encryptedCredentials, byte[] encryptedSecretKey, CommunicationsProgress progress)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("SystemID", systemId);
            parameters.Add("EncryptedSecretKey", encryptedSecretKey);
            parameters.Add("EncryptedCredential", encryptedCredentials);

            var response = SendMessage("SubmitEncryptedCredentials", parameters, progress);
            // Unlike ValidateCredentials, a blacklist failure comes back as true instead of being
            // thrown. Transport and server failures still throw.
            return response.GetBoolean("FailedBlacklist");
        }

        public string GetPacsCardId(string cardId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("CardID", cardId);

            var response = SendMessage("GetPACSCardID", parameters);
            return response.GetString("PACSCardID");
        }

        public List<ICertificate> GetCertificates(string cardId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("CardID", cardId);

            var response = SendMessage("GetCertificates", parameters);
            return serializer.Deserialize<List<ICertificate>>(response.GetBytes("Certificates"));
        }

        public byte[] GetPhoto(string cardId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("CardID", cardId);

            var response = SendMessage("GetPhoto", parameters);
            return response.GetBytes("Photo");
        }

        public IList<ICardholderCredentials> FindCard(string search)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("Search", search);

            var response = SendMessage("FindCard", parameters);
            return serializer.Deserialize<IList<ICardholderCredentials>>(response.GetBytes("Results"));
        }

        public void RemoveCard(long id, string pacsId, bool physicalDelete)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("ID", id);
            parameters.Add("PACSID", pacsId);
            parameters.Add("PhysicalDelete", physicalDelete);

            SendMessage("RemoveCard", parameters);
        }

        public Status GetPACSCardStatus(string pacsId, string cardId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("PACSID", pacsId);
            parameters.Add("CardID", cardId);

            var response = SendMessage("GetPACSCardStatus", parameters);
            // The integer is converted with Enum.ToObject, which does not check that the value is
            // defined in Status. An unknown number becomes an unnamed Status value instead of an
            // error.
            return (Status) Enum.ToObject(typeof (Status), response.GetInt("Status"));
        }

        public void ValidateCard(string cardId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("CardID", cardId);

            SendMessage("ValidateCard", parameters);
        }

        /// <summary>
        /// Runs the certificate manager on the remote server.
        /// </summary>
        public void RunCertificateManager()
        {
            // This call and the two below carry no parameters and only confirm success; a failure
            // throws from SendMessage.
            SendMessage("RunCertificateManager");
        }

        /// <summary>
        /// Runs the data import tool on the remote server.
        /// </summary>
        public void RunDataImport()
        {
            SendMessage("RunDataImport");
        }

        /// <summary>
        /// Runs the blacklist updater on the remote server.
        /// </summary>
        public void RunBlacklistUpdater()
        {
            SendMessage("RunBlacklistUpdater");
        }

        public IClientConfiguration GetUserFields()
        {
            var response = SendMessage("RetrieveUserFields");
            // Reads an entry with the same name as in UpdateConfiguration, ClientConfiguration,
            // but from the RetrieveUserFields reply and deserialized as IClientConfiguration.
            return serializer.Deserialize<IClientConfiguration>(response.GetBytes("ClientConfiguration"));
        }

        public void PamInitiateFirmwareUpdate(int pamLockId)
        {
            var parameters = new Dictionary<string, object>();
            // The PAM calls identify the lock by the integer LockID parameter.
            parameters.Add("LockID", pamLockId);

            SendMessage("PAMInitiateFirmwareUpdate", parameters);
        }

        public void PamRequestDiagnosticLog(int pamLockId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("LockID", pamLockId);

            SendMessage("PAMRequestDiagnosticLog", parameters);
        }

        public string PamGetInfo(int pamLockId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("LockID", pamLockId);

            var response = SendMessage("PAMGetInfo", parameters);
            return response.GetString("Info");
        }

        public void PamSaveAesKey(string password)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("Password", password);

            SendMessage("PAMSaveAESKey", parameters);
        }

        public IList<IUserField> MpxGetUserFields(string clientSystemId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("ActualClientSystemID", clientSystemId);

            // MPX calls go to the separate MPX host and port. They pass the system ID of the
            // client they act for as ActualClientSystemID.
            var response = MpxSendMessage("MPXRetrieveUserFields", parameters);
            // Deserialized as a List<IUserField> and returned through the IList interface.
            return serializer.Deserialize<List<IUserField>>(response.GetBytes("UserFields"));
        }

        public IList<IAccessRight> MpxGetAccessRights(string clientSystemId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("ActualClientSystemID", clientSystemId);

            var response = MpxSendMessage("MPXRetrieveAccessRights", parameters);
            return serializer.Deserialize<List<IAccessRight>>(response.GetBytes("AccessRights"));
        }

        public void MpxSubmitCredentials(ICardholderCredentials credentials, string clientSystemId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("Credential", serializer.Serialize(credentials));
            parameters.Add("ActualClientSystemID", clientSystemId);

            this.MpxSendMessage("MPXSubmitCredentials", parameters);
        }

        public void MpxUploadAuditSessions(IList<IAuditSession> sessions, string clientSystemId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("AuditSessions", serializer.Serialize(sessions));
            parameters.Add("ActualClientSystemID", clientSystemId);

            this.MpxSendMessage("MPXUploadAuditSessions", parameters);
        }

        public void MpxSaveMultipleTpks(IDictionary<string, ITwicPrivacyKey> tpks, string clientSystemId)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("TPKs", serializer.Serialize(tpks));
            parameters.Add("ActualClientSystemID", clientSystemId);

            this.MpxSendMessage("MPXUploadMultipleTPKs", parameters);
        }

        /// <summary>
        /// This method causes all available credential data to be loaded from
        /// a credential database directly into the C3 server database.
        /// </summary>
        /// <param name="dbProvider"></param>
        /// <param name="connectionString"></param>
        /// <param name="pacsIds"></param>
        public void ImportCredentialDatabase(string dbProvider, string connectionString, List<string> pacsIds)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("DBProvider", dbProvider);
            parameters.Add("ConnectionString", connectionString);
            // The PACS IDs are serialized into one parameter; the provider and connection string
            // go as plain strings.
            parameters.Add("PACSIDs", serializer.Serialize(pacsIds));
            SendMessage("ImportCredentialDatabase", parameters);
        }

        /// <summary>
        /// This method causes all the server tool/service to report on the credentials
        /// that it loaded from another database. Useful for display statistics on
        /// credential imports.
        /// </summary>
        /// <returns></returns>
        public Dictionary<string, int> GetCardRecordCounts()
        {
            IProtocolMessage response = SendMessage("GetCardRecordCounts");
            return serializer.Deserialize<Dictionary<string, int>>(response.GetBytes("RecordCounts"));
        }

        /// <summary>
        /// Reregister between PACSes
        /// </summary>
        /// <param name="sourcePacses">The source PACSes to reregister from.</param>
        /// <param name="destinationPacses">The destination PACSes.</param>
        public void ReRegister(List<string> sourcePacses, List<string> destinationPacses)
        {
            var parameters = new Dictionary<string, object>();
            parameters.Add("SourcePACSes", serializer.Serialize(sourcePacses));
            parameters.Add("DestinationPACSes", serializer.Serialize(destinationPacses));
            SendMessage("ReRegister", parameters);
        }

        /// <summary>
        /// Reregister a specific card between PACSes
        /// </summary>
        /// <param name="cardId">The card id that will be reregistered.</param>
        /// <param name="destinationPacses">The destination PACSes.</param>
        public void ReRegister(string cardId, List<string> destinationPacses)
        {
            // Both ReRegister overloads send the ReRegister message. This one includes CardID
            // where the other includes SourcePACSes; both include DestinationPACSes.
            var parameters = new Dictionary<string, object>();
            parameters.Add("CardID", cardId);
            parameters.Add("DestinationPACSes", serializer.Serialize(destinationPacses));
            SendMessage("ReRegister", parameters);
        }

        #region Private and Internal Methods

        /// <summary>
        /// Joins a name from a reply onto a base folder and throws RemoteCommunicationsException
        /// unless the full resolved path stays inside that folder. UpdateConfiguration uses it for
        /// template and data file names before writing any of them.
        /// </summary>
        private static string CombineWithinDirectory(string baseDir, string name)
        {
            // The trailing separator keeps a sibling such as C:\DataX from matching the base
            // C:\Data. An empty baseDir is treated as the current directory.
            string basePath = Path.GetFullPath(String.IsNullOrEmpty(baseDir) ? "." : baseDir)
                .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string combined = Path.Combine(baseDir, name);
            // Example: base C:\Data with name ..\x.cer resolves to C:\x.cer, which does not start
            // with C:\Data\, so it throws. certs\x.cer resolves to C:\Data\certs\x.cer and passes.
            // A rooted name replaces the base in Path.Combine, so it fails unless it lies under
            // the base. The comparison ignores case.
            if (!Path.GetFullPath(combined).StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
                throw new RemoteCommunicationsException("The server returned an invalid file name: " + name);
            return combined;
        }

        private IProtocolMessage MpxSendMessage(string messageName, IDictionary<string, object> parameters)
        {
            // Uses the MPX host and port from configuration, with no files and no progress
            // callback.
            return SendMessage(framework.Configuration.MpxServerUrl, framework.Configuration.MpxServerPort, messageName, parameters, new Dictionary<string, string>(), null);
        }

        /// <summary>
        /// The overloads below fill in defaults step by step: empty parameters, then null progress,
        /// then no files, then the main ServerUrl and ServerPort.
        /// </summary>
        private IProtocolMessage SendMessage(string messageName)
        {
            return SendMessage(messageName, new Dictionary<string, object>());
        }

        private IProtocolMessage SendMessage(string messageName, IDictionary<string, object> parameters)
        {
            return this.SendMessage(messageName, parameters, (CommunicationsProgress)null);
        }

        private IProtocolMessage SendMessage(string messageName, IDictionary<string, object> parameters, CommunicationsProgress progress)
        {
            return this.SendMessage(messageName, parameters, new Dictionary<string, string>(), progress);
        }

        private IProtocolMessage SendMessage(string messageName, IDictionary<string, object> parameters, IDictionary<string, string> files, CommunicationsProgress progress)
        {
            return this.SendMessage(this.framework.Configuration.ServerUrl, this.framework.Configuration.ServerPort, messageName, parameters, files, progress);
        }

        private IProtocolMessage SendMessage(string ip, int port, string messageName, IDictionary<string, object> parameters, IDictionary<string, string> files, CommunicationsProgress progress)
        {
            // The data directory is set on ProtocolManagerMain before every request, so a change
            // to DataDirectoryFull takes effect on the next call.
            ProtocolManagerMain.SetDataDir(framework.Configuration.DataDirectoryFull);
            IProtocolMessage send = protocolManager.CreateMessage(messageName);
            foreach (string key in parameters.Keys)
            {
                send.Add(key, parameters[key]);
            }
            foreach (string key in files.Keys)
            {
                // Each file is attached by path under its key, for example LogFile from
                // UpdateConfiguration.
                send.AddFile(key, files[key], false);
            }
            // A new client is created for every request from the shared protocol manager.
            IProtocolClient client = protocolManager.CreateClient(ip, port, null);
            IProtocolMessage response;
            if (progress == null)
            {
                response = client.Send(send);
            }
            else
            {
                // An anonymous delegate forwards the direction flag and the byte counts to
                // progress unchanged.
                response = client.Send(send, delegate(bool send1, int totalbytes, int bytes) { progress(send1, totalbytes, bytes); });
            }
            // These defaults cover a null reply: result stays false and the message says the host
            // could not be reached.
            bool result = false;
            string errorMessage = "Unable to communicate with host";
            if (response != null)
            {
                result = response.GetBoolean("result");
                errorMessage = response.GetString("failureMessage");
                log.DebugFormat("{0} response from the server: {1}, failureMessage: {2}", messageName, result, errorMessage);
            }

            // Every caller depends on this check. A false result flag or a null reply throws with
            // the failure message, so callers only ever read entries from successful replies.
            if (!result)
            {
                throw new RemoteCommunicationsException(errorMessage);
            }
            return response;
        }
        #endregion
    }

}
