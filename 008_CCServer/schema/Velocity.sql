-- The Velocity database: the tables and columns that the cert-check parts read and write, in plain SQL
-- (SQLite accepts it as it is; the SQL Server stand-in in stubs/SqlServer creates the database from it on first use).
CREATE TABLE Users (HostUserId integer PRIMARY KEY, FirstName nvarchar(64), LastName nvarchar(64), PhotoID int DEFAULT 1, Affiliation nvarchar(64));
CREATE TABLE UserDefinedFields (UserID int NOT NULL, FieldNo int NOT NULL, Value nvarchar(255));
CREATE TABLE UserDefinedFieldSetup (FieldNo int PRIMARY KEY, Caption nvarchar(64));
CREATE TABLE UserImages (UserImageId integer PRIMARY KEY, Image image);
CREATE TABLE UserCertificates (UserCertificateId integer PRIMARY KEY, HostUserId int NOT NULL, CertificateType nvarchar(16), Certificate image,
  SHA256 nvarchar(64), CertStatus nvarchar(1), LastCheckDate datetime, LastCheckStatus nvarchar(1), Uuid nvarchar(64),
  ValidationProfileID int, FICAMState nvarchar(16) DEFAULT '');
CREATE TABLE UserCredentials (CredentialId integer PRIMARY KEY, HostUserId int NOT NULL, HostDescription nvarchar(64), HostIsActivated bit DEFAULT 0,
  fDeactivated bit DEFAULT 0, HostExpirationDate datetime, HostExpirationUsed bit DEFAULT 0, IsRevoked bit DEFAULT 0, MatchCode nvarchar(64));
CREATE TABLE UserCredentialFunctions (CredentialId int NOT NULL, HostZone int, MasterDoorGroupId int);
CREATE TABLE CredentialTemplates (CredentialTemplateId integer PRIMARY KEY, HostDescription nvarchar(64));
CREATE TABLE DoorGroups (DoorGroupId integer PRIMARY KEY, DoorGroupName nvarchar(64));
CREATE TABLE MasterDoorGroups (MasterDoorGroupId integer PRIMARY KEY, MasterDoorGroupName nvarchar(64));
CREATE TABLE PersonGroups (PersonGroupID integer PRIMARY KEY, GroupName nvarchar(64));
CREATE TABLE PersonGroupMembers (PersonGroupID int NOT NULL, HostUserId int NOT NULL);
CREATE TABLE PSGUserCredentialCertificates (HostUserId int PRIMARY KEY, AuthCert image);
CREATE TABLE PSGUserCredentialCertificateLog (LogId integer PRIMARY KEY, HostUserId int, [DateTime] datetime, CertName nvarchar(255),
  CertMsg nvarchar(1024), CertMsgType nvarchar(32), CheckCertAction nvarchar(64), CheckCertError nvarchar(1024));
CREATE TABLE PIVCertCheckingServiceConfig ([Application] nvarchar(64) NOT NULL, [Property] nvarchar(64) NOT NULL, [Value] nvarchar(4000), CardProfileID int NOT NULL DEFAULT 0);
CREATE TABLE VelocityServices (ServiceName nvarchar(64) PRIMARY KEY, Installed bit DEFAULT 0);
CREATE TABLE MiscProperties ([Name] nvarchar(64) PRIMARY KEY, [Value] nvarchar(255));
CREATE TABLE FICAMValidationConfigurationLog (FICAMValidationConfigurationID integer PRIMARY KEY, CardProfileID int, StartTime datetime, EndTime datetime,
  ConfigurationData nvarchar(4000), [Type] int, Operator nvarchar(64), Workstation nvarchar(64));
CREATE TABLE FICAMValidationLog (FICAMValidationID integer PRIMARY KEY, FICAMValidationConfigurationID int, ValidatorName nvarchar(64), [Option] nvarchar(64),
  Result nvarchar(64), Description nvarchar(1024), Uuid nvarchar(64), ActionTaken nvarchar(64));
CREATE TABLE Workstations (WorkstationID integer PRIMARY KEY, WorkstationName nvarchar(64), SiteID int);
CREATE TABLE Sites (SiteID integer PRIMARY KEY, SiteDescr nvarchar(64));
CREATE TABLE OperatorDetailLog (LogId integer PRIMARY KEY, SecurityDomain nvarchar(64), SecurityDomainID nvarchar(16), OperatorName nvarchar(64), OperatorID int,
  WorkstationName nvarchar(64), WorkstationID int, [DateTime] datetime, ActionTaken nvarchar(256), ObjectName nvarchar(256), ObjectID int, ObjectValue nvarchar(4000), Reason nvarchar(4000));
CREATE TABLE Customers (CustomerName nvarchar(64), CrmUrl nvarchar(255));
CREATE TABLE Licenses (LicenseID integer PRIMARY KEY, Component nvarchar(64), EncryptedLicense nvarchar(4000), SEN nvarchar(64), PurchaseDate datetime, Deactivated bit, DeactivationKey nvarchar(255));
-- the enrolment listener's key/value configuration (013 creates it when missing)
CREATE TABLE UserConfig ([Key] nvarchar(100) NOT NULL PRIMARY KEY, [Value] nvarchar(4000) NULL);
-- the integrated events that the access-control SDK records
CREATE TABLE IntegratedEvents (IntegratedEventId integer PRIMARY KEY, Address nvarchar(64), EventID int, EventTime datetime,
  P1 nvarchar(255), P2 nvarchar(255), P3 nvarchar(255), P4 nvarchar(255), P5 nvarchar(255), P6 nvarchar(255), P7 nvarchar(255), P8 nvarchar(255), P9 nvarchar(255), P10 nvarchar(255));
-- stored procedures: the body runs with the call's @parameters
CREATE TABLE StoredProcedures ([Name] nvarchar(128) PRIMARY KEY, Body nvarchar(4000));
INSERT INTO StoredProcedures VALUES ('sp_InsertOperatorDetailLog', 'INSERT INTO OperatorDetailLog (SecurityDomain, SecurityDomainID, OperatorName, OperatorID, WorkstationName, WorkstationID, [DateTime], ActionTaken, ObjectName, ObjectID, ObjectValue, Reason) VALUES (@SecurityDomain, @SecurityDomainID, @OperatorName, @OperatorID, @WorkstationName, @WorkstationID, @DateTime, @ActionTaken, @ObjectName, @ObjectID, @ObjectValue, @Reason)');
INSERT INTO StoredProcedures VALUES ('sp_GetCustomerNames', 'SELECT CustomerName, CrmUrl FROM Customers');
INSERT INTO StoredProcedures VALUES ('sp_GetConfiguration', 'SELECT [Name], [Value] FROM MiscProperties');
INSERT INTO StoredProcedures VALUES ('sp_FetchUser', 'SELECT HostUserId, FirstName, LastName FROM Users');
-- The scheduler reads this setting at every start, in file mode too.
INSERT INTO PIVCertCheckingServiceConfig ([Application], [Property], [Value]) VALUES ('certCheckApi', 'OCSPfailover', 'False');
-- The FICAM validation options that the scheduler reads at start (DB mode) and for every certificate it checks.
INSERT INTO PIVCertCheckingServiceConfig ([Application], [Property], [Value]) VALUES ('FRTCValidationOptions', 'CAKCertCheck', 'False'),
  ('FRTCValidationOptions', 'CPVFlags', '0'), ('FRTCValidationOptions', 'UseStrictAKIDSKIDChaining', 'False'),
  ('FRTCValidationOptions', 'UseStrictNameChaining', 'False'), ('FRTCValidationOptions', 'LogSuccessfulValidations', 'False');
