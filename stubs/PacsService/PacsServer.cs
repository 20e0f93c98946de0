// Stand-in for the PACS Service, the server behind 005's RemoteCommunications: keeps registered cards and
// their PACS assignments, audit logs, users, the client configuration and its RSA key in a data folder, and
// answers the protocol messages the jobs send. Panels are not commanded.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using Evsator.Application.Framework;
using Evsator.Application.Framework.DoorControl;
using Evsator.Protocol.Manager;
using Evsator.SecureStorage;
using Mono.Data.Sqlite;

namespace PacsServiceStandIn
{
    public class PacsServer
    {
        /// <summary>The PACS a newly registered card is assigned to.</summary>
        public const string DefaultPacs = "Default";

        private static readonly string[] AuditColumns = { "SystemID", "MachineID", "OperatorUserName", "Fascn", "CardHolderName", "StartTime", "StopTime", "AuthenticatedResult", "PassageResult", "Description" };

        private readonly int _port;
        private readonly string _databaseFile;
        private readonly byte[] _key;
        private readonly IProtocolServer _server;
        private readonly Serializer _serializer = new Serializer();
        private readonly ClientConfigurationObject _configuration = new ClientConfigurationObject { DoorControlOptions = new SimpleDoorControlOptions() };
        private readonly object _sync = new object();

        public PacsServer(int port, string dataDir, string pfx)
        {
            _port = port;
            Directory.CreateDirectory(dataDir);
            string keyFile = Path.Combine(dataDir, "server.key");
            if (!File.Exists(keyFile))
                File.WriteAllBytes(keyFile, new CryptoProvider().ToByteArray(false));
            _key = File.ReadAllBytes(keyFile);
            _databaseFile = Path.Combine(dataDir, "pacs.db");
            Execute("CREATE TABLE IF NOT EXISTS Cards (CardId TEXT PRIMARY KEY, CardholderName TEXT, ExpirationDate TEXT, SystemID TEXT, Registered TEXT)");
            Execute("CREATE TABLE IF NOT EXISTS CardPacs (CardId TEXT, PacsId TEXT, Status INTEGER)");
            Execute("CREATE TABLE IF NOT EXISTS AuditLogs (" + string.Join(", ", AuditColumns) + ")");
            Execute("CREATE TABLE IF NOT EXISTS Users (UserId TEXT PRIMARY KEY, Data BLOB)");
            // The transport's listener is dual-stack, so 127.0.0.1 is given in its IPv6 form.
            _server = ProtocolManagerMain.Create(null).CreateServer(IPAddress.Parse("::ffff:127.0.0.1"), port, pfx != null,
                pfx == null ? null : new X509Certificate2(pfx), Handle);
        }

        /// <summary>Starts listening and returns once a connection is accepted.</summary>
        public void Start()
        {
            _server.Start();
            for (int i = 0; ; i++)
            {
                try
                {
                    using (new TcpClient("127.0.0.1", _port))
                        return;
                }
                catch (SocketException)
                {
                    if (i == 50 || _server.Stopped && i > 5)
                        throw;
                    Thread.Sleep(100);
                }
            }
        }

        public void Stop()
        {
            _server.Stop();
        }

        private void Handle(IProtocolMessage msg, IProtocolMessage response, IPAddress remoteAddress)
        {
            try
            {
                lock (_sync)
                    Answer(msg, response);
                response.Add("result", true);
                response.Add("failureMessage", "");
            }
            catch (Exception ex)
            {
                response.Add("result", false);
                response.Add("failureMessage", ex.Message);
            }
        }

        private void Answer(IProtocolMessage msg, IProtocolMessage response)
        {
            string systemId = msg.Fields.Contains("SystemID") ? msg.GetString("SystemID") : "";
            switch (msg.Name)
            {
                case "Handshake":
                    break;
                case "CheckSoftwareUpdates":
                    response.Add("SentUpdate", false);
                    break;
                case "ShouldSendLog":
                    response.Add("SendLog", false);
                    break;
                case "ConfigurationData":
                    foreach (IUser user in _serializer.Deserialize<IEnumerable<IUser>>(msg.GetBytes("users")) ?? new IUser[0])
                        Execute("INSERT OR REPLACE INTO Users (UserId, Data) VALUES (@p0, @p1)", user.UserId, _serializer.Serialize(user));
                    var configuration = _serializer.Clone(_configuration);
                    foreach (var row in Query("SELECT Data FROM Users ORDER BY UserId"))
                        configuration.Users.Add(_serializer.Deserialize<IUser>((byte[])row[0]));
                    response.Add("ClientConfiguration", _serializer.Serialize(configuration));
                    response.Add("FileNames", _serializer.Serialize(new List<string>()));
                    break;
                case "RetrieveUserFields":
                    response.Add("ClientConfiguration", _serializer.Serialize(_configuration));
                    break;
                case "GetPublicKey":
                    response.Add("PublicKey", new CryptoProvider(_key, false).ToByteArray(true));
                    break;
                case "SubmitCredentials":
                    Register(_serializer.Deserialize<ICardholderCredentials>(msg.GetBytes("Credential")), systemId);
                    break;
                case "SubmitEncryptedCredentials":
                    var crypto = new CryptoProvider(_key, false) { EncryptedSecretKey = msg.GetBytes("EncryptedSecretKey") };
                    Register(_serializer.Deserialize<ICardholderCredentials>(crypto.Decrypt(msg.GetBytes("EncryptedCredential"))), systemId);
                    response.Add("FailedBlacklist", false);
                    break;
                case "ValidateCredentials":
                    CheckActive(_serializer.Deserialize<ICardholderCredentials>(msg.GetBytes("Credential")).CardId);
                    response.Add("FailedBlacklistsReason", "");
                    break;
                case "ValidateCard":
                    CheckActive(msg.GetString("CardID"));
                    break;
                case "SuspendCredential":
                    SetStatus(msg.GetString("CardIdentifier"), null, Status.Inactive);
                    break;
                case "SuspendCredentialPACS":
                    SetStatus(msg.GetString("CardIdentifier"), msg.GetString("PACSID"), Status.Inactive);
                    break;
                case "UnsuspendCredentialPACS":
                    SetStatus(msg.GetString("CardIdentifier"), msg.GetString("PACSID"), Status.Active);
                    break;
                case "GetPACSCardStatus":
                    var status = Query("SELECT Status FROM CardPacs WHERE CardId = @p0 AND PacsId = @p1", msg.GetString("CardID"), msg.GetString("PACSID"));
                    if (status.Count == 0)
                        throw new InvalidOperationException("Card " + msg.GetString("CardID") + " is not registered in PACS " + msg.GetString("PACSID"));
                    response.Add("Status", Convert.ToInt32(status[0][0]));
                    break;
                case "ReRegister":
                    var destinations = _serializer.Deserialize<List<string>>(msg.GetBytes("DestinationPACSes"));
                    var cards = msg.Fields.Contains("CardID")
                        ? Query("SELECT CardId FROM Cards WHERE CardId = @p0", msg.GetString("CardID"))
                        : _serializer.Deserialize<List<string>>(msg.GetBytes("SourcePACSes"))
                            .SelectMany(pacs => Query("SELECT CardId FROM CardPacs WHERE PacsId = @p0", pacs)).ToList();
                    if (cards.Count == 0)
                        throw new InvalidOperationException("No registered card to re-register");
                    foreach (var card in cards)
                    {
                        Execute("DELETE FROM CardPacs WHERE CardId = @p0", card[0]);
                        foreach (string pacs in destinations)
                            Execute("INSERT INTO CardPacs (CardId, PacsId, Status) VALUES (@p0, @p1, @p2)", card[0], pacs, (int)Status.Active);
                    }
                    break;
                case "GetCardRecordCounts":
                    response.Add("RecordCounts", _serializer.Serialize(Query("SELECT PacsId, COUNT(*) FROM CardPacs GROUP BY PacsId")
                        .ToDictionary(r => (string)r[0], r => Convert.ToInt32(r[1]))));
                    break;
                case "UploadAuditSessions":
                    foreach (IAuditSession session in _serializer.Deserialize<IEnumerable<IAuditSession>>(msg.GetBytes("AuditSessions")))
                    {
                        var values = AuditColumns.Select(c => session.GetType().GetProperty(c)?.GetValue(session)).Select(v => v is Enum ? v.ToString() : v).ToArray();
                        values[0] = values[0] ?? systemId;
                        Execute("INSERT INTO AuditLogs VALUES (" + string.Join(", ", values.Select((v, i) => "@p" + i)) + ")", values);
                    }
                    break;
                case "DatabaseQuery":
                    List<string> columns;
                    response.Add("QueryResults", _serializer.Serialize(Query(msg.GetString("Query"), out columns)));
                    response.Add("ColumnNames", _serializer.Serialize(columns));
                    break;
                case "RetrieveCacheDatabase":
                    response.Add("DatabaseFile", File.ReadAllBytes(_databaseFile));
                    response.Add("LastSync", DateTime.Now);
                    break;
                default:
                    throw new NotSupportedException("The PACS Service stand-in does not handle " + msg.Name);
            }
        }

        private void Register(ICardholderCredentials credentials, string systemId)
        {
            if (credentials == null || string.IsNullOrEmpty(credentials.CardId))
                throw new InvalidOperationException("The credential carries no card ID");
            Execute("INSERT OR REPLACE INTO Cards (CardId, CardholderName, ExpirationDate, SystemID, Registered) VALUES (@p0, @p1, @p2, @p3, @p4)",
                credentials.CardId, credentials.CardholderName, credentials.ExpirationDate, systemId, DateTime.Now);
            if (Query("SELECT 1 FROM CardPacs WHERE CardId = @p0", credentials.CardId).Count == 0)
                Execute("INSERT INTO CardPacs (CardId, PacsId, Status) VALUES (@p0, @p1, @p2)", credentials.CardId, DefaultPacs, (int)Status.Active);
        }

        private void CheckActive(string cardId)
        {
            var statuses = Query("SELECT Status FROM CardPacs WHERE CardId = @p0", cardId);
            if (statuses.Count == 0)
                throw new InvalidOperationException("Card " + cardId + " is not registered");
            if (statuses.All(s => Convert.ToInt32(s[0]) != (int)Status.Active))
                throw new InvalidOperationException("Card " + cardId + " is suspended");
        }

        private void SetStatus(string cardId, string pacsId, Status status)
        {
            if (Execute("UPDATE CardPacs SET Status = @p0 WHERE CardId = @p1 AND (@p2 IS NULL OR PacsId = @p2)", (int)status, cardId, pacsId) == 0)
                throw new InvalidOperationException("Card " + cardId + " is not registered" + (pacsId == null ? "" : " in PACS " + pacsId));
        }

        private SqliteCommand Command(SqliteConnection connection, string sql, object[] values)
        {
            var command = new SqliteCommand(sql, connection);
            for (int i = 0; i < values.Length; i++)
                command.Parameters.Add(new SqliteParameter("@p" + i, values[i]));
            return command;
        }

        private int Execute(string sql, params object[] values)
        {
            using (var connection = new SqliteConnection("Data Source=" + _databaseFile + ";Version=3;"))
            {
                connection.Open();
                using (var command = Command(connection, sql, values))
                    return command.ExecuteNonQuery();
            }
        }

        private List<IList<object>> Query(string sql, params object[] values)
        {
            List<string> columns;
            return Query(sql, out columns, values);
        }

        private List<IList<object>> Query(string sql, out List<string> columns, params object[] values)
        {
            using (var connection = new SqliteConnection("Data Source=" + _databaseFile + ";Version=3;"))
            {
                connection.Open();
                using (var command = Command(connection, sql, values))
                using (var reader = command.ExecuteReader())
                {
                    columns = Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToList();
                    var rows = new List<IList<object>>();
                    while (reader.Read())
                        rows.Add(Enumerable.Range(0, reader.FieldCount).Select(i => reader.IsDBNull(i) ? null : reader.GetValue(i)).ToList());
                    return rows;
                }
            }
        }
    }
}
