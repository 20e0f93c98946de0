/*
 * Reads one stored CRL's issuer name, thisUpdate and nextUpdate from a SQLite database file when
 * the object is constructed, then serves them as read-only ICrl properties. The constructor opens
 * its own connection through SQLiteCrlStorage and looks up the Crl row whose CrlId equals
 * recordId. It disposes the connection before returning, so no database handle is kept afterwards.
 */
using System;
using System.Data;
using System.IO;

using log4net;

using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Utilities.Date;
using Org.BouncyCastle.X509;

namespace Com.Evsator.PivCheck.Crl.SQLite
{
    internal class SQLiteCrl: ICrl
    {
        private readonly FileInfo fileInfo;
        private readonly X509Name issuer;
        private readonly int recordId;
        private readonly DateTime thisUpdate;
        private readonly DateTime nextUpdate;

        public SQLiteCrl(FileInfo fileInfo, int recordId)
        {
            this.fileInfo = fileInfo;
            this.recordId = recordId;

            using (var connection = SQLiteCrlStorage.GetDbConnection(fileInfo))
            {
                connection.Open();
                using (var command = connection.CreateCommand())
                {
                    command.CommandText = @"
                        SELECT
                            IssuerDN,
                            ThisUpdate,
                            NextUpdate
                        FROM
                            Crl
                        WHERE
                            CrlId = @CrlId
                    ";
                    // The id is bound as a command parameter rather than spliced into the SQL
                    // text.
                    SQLiteCrlStorage.AddParameter(command, "@CrlId", recordId);
                    using (var reader = command.ExecuteReader())
                    {
                        // Only the first matching row is read.
                        reader.Read();

                        // IssuerDN is stored as a distinguished-name string and is parsed back
                        // into an X509Name here.
                        issuer = new X509Name(reader.GetString(0));
                        thisUpdate = reader.GetDateTime(1);
                        nextUpdate = reader.GetDateTime(2);
                    }
                }
            }
        }

        #region ICrl Members

        public FileInfo FileInfo
        {
            get { return fileInfo; }
        }

        public X509Name Issuer
        {
            get { return issuer; }
        }

        public int RecordId
        {
            get { return recordId; }
        }

        public DateTime ThisUpdate
        {
            get { return thisUpdate; }
        }

        public DateTime NextUpdate
        {
            get { return nextUpdate; }
        }

        #endregion
    }
}
