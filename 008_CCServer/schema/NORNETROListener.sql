-- The NORNETRO listener's database: reader messages, transactions and thread logs, in plain SQL
-- (SQLite accepts it as it is; the SQL Server stand-in in stubs/SqlServer creates the database from it on first use).
CREATE TABLE Messages (MessageID integer PRIMARY KEY, ReaderTransactionId int, [DateTime] datetime, ReaderIP nvarchar(64), ReaderPort int,
  BinaryMessage image, MessageNumber int, ParsedData ntext, ResponseDescription nvarchar(1024), BinaryResponse image,
  CertName nvarchar(255), CertMsg nvarchar(1024), CertMsgType nvarchar(32), MessageError nvarchar(1024));
CREATE TABLE ReaderTransactions (ReaderTransactionID integer PRIMARY KEY, MessageId int);
CREATE TABLE Log_ReaderThread (LogId integer PRIMARY KEY, Message nvarchar(4000), [DateTime] datetime);
CREATE TABLE Log_OcspThread (LogId integer PRIMARY KEY, Message nvarchar(4000), [DateTime] datetime);
