-- cs5: the clinic database, as far as this program reads and writes it.
-- Run by the SQL Server stand-in (stubs/SqlServer) when the cs5 database does not exist yet.
-- The database's own procedures and functions that the program calls (fenrobexApptArchive,
-- YERolloverAuto, fenrobexGetDBFileName, fenrobexGetDBSizeMB, fenrobexGetDBLogSizeMB,
-- fenrobexStripSpecChars) are built into the stand-in and work on these tables.
-- $(ClinicRoot) is a scripting variable (sqlcmd -v): the clinic's folder on this machine, which
-- the stand-in puts in (its --var ClinicRoot=DIR, by default <data>/clinic).
SET NOCOUNT ON;
GO

CREATE TABLE tblCust (
    CustId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CustTypeCode varchar(4) NULL,
    LastName varchar(40) NULL,
    FirstName varchar(25) NULL,
    Active bit NOT NULL DEFAULT 1
);
GO
CREATE TABLE tblCust_User (
    UserId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CustId int NULL,
    LogonName varchar(50) NULL,
    LogonStatus varchar(20) NULL,
    LoggedInAtDT datetime NULL,
    LoggedInOn varchar(50) NULL,
    LastDocOpenedPath varchar(255) NULL
);
GO
CREATE TABLE tblCust_Comp (
    CustCompId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CustId int NOT NULL,
    ModuleCode varchar(4) NOT NULL,
    ModuleSerialNum varchar(25) NULL,
    VersionNum varchar(10) NULL,
    VersionDT date NULL,
    ExpiryDT date NULL,
    MaxRecs int NULL,
    ReportHeader varchar(50) NULL
);
GO
CREATE TABLE tblCust_Clin (
    CustId int NOT NULL PRIMARY KEY,
    ClinicId int NULL
);
GO
CREATE TABLE tblCust_Prac (
    PracID int NOT NULL PRIMARY KEY,
    HideFromSchdYN bit NOT NULL DEFAULT 0,
    HideFromResListYN bit NOT NULL DEFAULT 0
);
GO
CREATE TABLE tblCity (
    CityId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    City varchar(25) NOT NULL,
    ProvinceCode varchar(4) NULL,
    CountryCode varchar(4) NULL
);
GO
CREATE TABLE tblCustAddress (
    CustAddressId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CustId int NOT NULL,
    Address varchar(40) NULL,
    Address2 varchar(40) NULL,
    City varchar(25) NULL,
    ProvinceCode varchar(4) NULL,
    CountryCode varchar(4) NULL,
    PostalCode varchar(9) NULL
);
GO
CREATE TABLE tblSystem (
    SystemId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ForceFullBackupYN bit NOT NULL DEFAULT 0,
    CurrentYear int NULL,
    AuditUserId int NULL,
    AuditDT datetime NULL
);
GO
CREATE TABLE tblSystemPath (
    SystemPathId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PathKeyCode varchar(20) NOT NULL,
    SystemPath varchar(255) NULL,
    DialogType char(1) NULL,
    Description varchar(100) NULL
);
GO
CREATE TABLE tblTypeBackupInterval (
    BackupIntervalTypeCode varchar(4) NOT NULL PRIMARY KEY,
    BackupIntervalType varchar(25) NOT NULL,
    SortOrder int NOT NULL,
    OnlineYN bit NOT NULL DEFAULT 0,
    BackupFileExt varchar(10) NOT NULL,
    FileRetentionNum int NOT NULL,
    IntervalDays int NOT NULL
);
GO
CREATE TABLE tblBackupConfig (
    BackupConfigId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ManualYN bit NULL,
    AutomaticYN bit NULL,
    UserName varchar(255) NULL,
    UserPwd varchar(255) NULL,
    BackupTime time(0) NULL,
    DataRetentionNum int NULL,
    DataLocalYN bit NULL,
    CopyToDataPath1YN bit NULL,
    CopyToDataPath2YN bit NULL,
    DataPath1 varchar(255) NULL,
    DataPath2 varchar(255) NULL,
    DataOnlineYN bit NULL,
    DataFTPFileChunkSize int NULL,
    DataDeleteOnSuccessYN bit NULL,
    FileLocalYN bit NULL,
    FileLocalIntervalType varchar(4) NULL,
    CopyToFilePath1YN bit NULL,
    CopyToFilePath2YN bit NULL,
    FilePath1 varchar(255) NULL,
    FilePath2 varchar(255) NULL,
    FileOnlineYN bit NULL,
    FileOnlineIntervalType varchar(4) NULL,
    FileFTPFileChunkSize int NULL,
    LoggedInEmailAddrTo varchar(255) NULL,
    LoggedInEmailAddrCC varchar(255) NULL,
    LoggedInEmailAddrBCC varchar(255) NULL,
    LoggedInEmailSubject varchar(255) NULL,
    LoggedInEmailBody varchar(2000) NULL,
    AuditUserId int NULL,
    AuditDT datetime NULL,
    CreatedUserId int NULL,
    CreatedDT datetime NULL
);
GO
CREATE TABLE tblBackupLog (
    BackupLogId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserId int NULL,
    UserName varchar(50) NULL,
    BackupDT datetime NULL,
    MachineName varchar(255) NULL,
    CSVersion varchar(10) NULL,
    SyneTecVersion varchar(20) NULL,
    LogSizeStart decimal(18,2) NULL,
    DataSizeStart decimal(18,2) NULL,
    TotalBackupDuration int NULL,
    CompletedYN bit NULL,
    DataUploadYN bit NULL,
    DataBackupDuration int NULL,
    DataUploadDuration int NULL,
    DataZipFileName varchar(255) NULL,
    DataZipFileSize decimal(18,2) NULL,
    FileZipIntervalType varchar(4) NULL,
    FileZipFileName varchar(255) NULL,
    FileZipFileSize decimal(18,2) NULL,
    FileOnlineUploadDuration int NULL,
    AuditUserId int NULL,
    AuditDT datetime NULL,
    CreatedUserId int NULL,
    CreatedDT datetime NULL
);
GO
CREATE TABLE tblBackupDates (
    BackupDatesId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LastBackupDT datetime NULL,
    LastFullBackupDT datetime NULL,
    LastFullSize int NULL,
    AuditUserId int NULL,
    AuditDT datetime NULL
);
GO
CREATE TABLE tblBackupFolders (
    BackupFolderId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FolderPath varchar(255) NOT NULL,
    AuditUserId int NULL,
    AuditDT datetime NULL
);
GO
CREATE TABLE tblAppt (
    ApptId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CustId int NOT NULL,
    PracId int NULL,
    ApptDT datetime NOT NULL,
    Duration int NULL,
    Notes varchar(255) NULL,
    AuditUserId int NULL,
    AuditDT datetime NULL
);
GO
CREATE INDEX IX_tblAppt_ApptDT ON tblAppt (ApptDT);
GO
CREATE TABLE tblApptArchive (
    ApptArchiveId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ApptId int NOT NULL,
    CustId int NOT NULL,
    PracId int NULL,
    ApptDT datetime NOT NULL,
    Duration int NULL,
    Notes varchar(255) NULL,
    AuditUserId int NULL,
    AuditDT datetime NULL,
    ArchivedDT datetime NULL
);
GO
CREATE TABLE tblYERollover (
    YERolloverId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    YearEnded int NOT NULL,
    RolloverDT datetime NOT NULL,
    UserId int NULL,
    AutoYN bit NOT NULL DEFAULT 0
);
GO

-- Seed: one clinic, its practitioners and users.
INSERT INTO tblCust (CustTypeCode, LastName, FirstName, Active) VALUES ('comp', N'Riverside Chiropractic & Wellness', NULL, 1);
INSERT INTO tblCust (CustTypeCode, LastName, FirstName, Active) VALUES ('prac', 'Moreau', 'Anne', 1);
INSERT INTO tblCust (CustTypeCode, LastName, FirstName, Active) VALUES ('prac', 'Okafor', 'David', 1);
INSERT INTO tblCust (CustTypeCode, LastName, FirstName, Active) VALUES ('pat', 'Lindqvist', 'Maria', 1);
INSERT INTO tblCust (CustTypeCode, LastName, FirstName, Active) VALUES ('pat', 'Haddad', 'Sami', 1);
INSERT INTO tblCust_Comp (CustId, ModuleCode, ModuleSerialNum, VersionNum, VersionDT, ExpiryDT, MaxRecs, ReportHeader)
    VALUES (1, 'Chir', 'CHIR-0001-DEMO', '5.2.14', '2023-03-01', '2030-12-31', 1001, 'Riverside Chiropractic & Wellness');
INSERT INTO tblCust_Clin (CustId, ClinicId) VALUES (1, 1001);
INSERT INTO tblCust_Prac (PracID, HideFromSchdYN, HideFromResListYN) VALUES (2, 0, 0);
INSERT INTO tblCust_Prac (PracID, HideFromSchdYN, HideFromResListYN) VALUES (3, 0, 1);
INSERT INTO tblCity (City, ProvinceCode, CountryCode) VALUES ('Kingston', 'ON', 'CA');
INSERT INTO tblCustAddress (CustId, Address, Address2, City, ProvinceCode, CountryCode, PostalCode)
    VALUES (1, '12 Front Street', 'Suite 3', 'Kingston', 'ON', 'CA', 'K7L 1A1');
INSERT INTO tblCust_User (CustId, LogonName, LogonStatus, LoggedInAtDT, LoggedInOn, LastDocOpenedPath) VALUES (2, 'amoreau', 'Logged In', DATEADD(hour, -2, GETDATE()), 'FRONTDESK1', NULL);
INSERT INTO tblCust_User (CustId, LogonName, LogonStatus, LoggedInAtDT, LoggedInOn, LastDocOpenedPath) VALUES (3, 'dokafor', 'Logged In', DATEADD(minute, -35, GETDATE()), 'TREATMENT2', NULL);
INSERT INTO tblCust_User (CustId, LogonName, LogonStatus, LoggedInAtDT, LoggedInOn, LastDocOpenedPath) VALUES (1, 'Admin', NULL, NULL, NULL, NULL);

-- System settings and paths.
INSERT INTO tblSystem (ForceFullBackupYN, CurrentYear, AuditUserId, AuditDT) VALUES (0, YEAR(GETDATE()), 1, GETDATE());
INSERT INTO tblSystemPath (PathKeyCode, SystemPath, DialogType, Description) VALUES ('PathRoot', '$(ClinicRoot)\', 'D', 'Server root directory');
INSERT INTO tblSystemPath (PathKeyCode, SystemPath, DialogType, Description) VALUES ('PathSQLBackup', '$(ClinicRoot)\Backups\', 'D', 'SQL Server database backups');
INSERT INTO tblSystemPath (PathKeyCode, SystemPath, DialogType, Description) VALUES ('PathDocs', '$(ClinicRoot)\Docs\', 'D', 'Patient documents');
INSERT INTO tblSystemPath (PathKeyCode, SystemPath, DialogType, Description) VALUES ('PathImages', '$(ClinicRoot)\Images\', 'D', 'Patient images');

-- Backup interval types (interval days follow the BackupInterval enum). A file backup of any
-- interval is encrypted to .cf5, the extension the restore (*.c?5) and the upload (.cf5) take.
INSERT INTO tblTypeBackupInterval VALUES ('Day', 'Daily', 1, 0, 'cf5', 7, 1);
INSERT INTO tblTypeBackupInterval VALUES ('Week', 'Weekly', 2, 1, 'cf5', 4, 7);
INSERT INTO tblTypeBackupInterval VALUES ('Mo', 'Monthly', 3, 1, 'cf5', 3, 28);
INSERT INTO tblTypeBackupInterval VALUES ('BiMo', 'Bi-Monthly', 4, 1, 'cf5', 3, 56);
INSERT INTO tblTypeBackupInterval VALUES ('Qtr', 'Quarterly', 5, 1, 'cf5', 4, 84);

-- The default backup configuration.
INSERT INTO tblBackupConfig (ManualYN, AutomaticYN, UserName, UserPwd, BackupTime, DataRetentionNum, DataLocalYN, CopyToDataPath1YN, CopyToDataPath2YN,
    DataPath1, DataPath2, DataOnlineYN, DataFTPFileChunkSize, DataDeleteOnSuccessYN, FileLocalYN, FileLocalIntervalType, CopyToFilePath1YN, CopyToFilePath2YN,
    FilePath1, FilePath2, FileOnlineYN, FileOnlineIntervalType, FileFTPFileChunkSize, LoggedInEmailAddrTo, LoggedInEmailAddrCC, LoggedInEmailAddrBCC,
    LoggedInEmailSubject, LoggedInEmailBody, AuditUserId, AuditDT, CreatedUserId, CreatedDT)
VALUES (0, 1, '', '', '02:00:00', 28, 1, 0, 0,
    '', '', 0, 5, 0, 1, 'Week', 0, 0,
    '', '', 0, 'Mo', 5, 'frontdesk@clinic.example', '', '',
    'Users still logged in at backup time', 'These users were still logged in when the backup started:', 1, GETDATE(), 1, GETDATE());

INSERT INTO tblBackupDates (LastBackupDT, LastFullBackupDT, LastFullSize, AuditUserId, AuditDT) VALUES ('1900-01-01', '1900-01-01', 0, 1, GETDATE());
INSERT INTO tblBackupFolders (FolderPath, AuditUserId, AuditDT) VALUES ('Docs', 1, GETDATE());
INSERT INTO tblBackupFolders (FolderPath, AuditUserId, AuditDT) VALUES ('Images', 1, GETDATE());

-- Appointments: some older than a year, for fenrobexApptArchive.
INSERT INTO tblAppt (CustId, PracId, ApptDT, Duration, Notes, AuditUserId, AuditDT) VALUES (4, 2, DATEADD(day, -800, GETDATE()), 30, 'Initial assessment', 1, GETDATE());
INSERT INTO tblAppt (CustId, PracId, ApptDT, Duration, Notes, AuditUserId, AuditDT) VALUES (4, 2, DATEADD(day, -500, GETDATE()), 15, 'Follow-up', 1, GETDATE());
INSERT INTO tblAppt (CustId, PracId, ApptDT, Duration, Notes, AuditUserId, AuditDT) VALUES (5, 3, DATEADD(day, -400, GETDATE()), 30, 'Initial assessment', 1, GETDATE());
INSERT INTO tblAppt (CustId, PracId, ApptDT, Duration, Notes, AuditUserId, AuditDT) VALUES (5, 3, DATEADD(day, -30, GETDATE()), 15, 'Adjustment', 1, GETDATE());
INSERT INTO tblAppt (CustId, PracId, ApptDT, Duration, Notes, AuditUserId, AuditDT) VALUES (4, 2, DATEADD(day, -3, GETDATE()), 15, 'Adjustment', 1, GETDATE());
INSERT INTO tblAppt (CustId, PracId, ApptDT, Duration, Notes, AuditUserId, AuditDT) VALUES (4, 2, DATEADD(day, 7, GETDATE()), 15, 'Adjustment', 1, GETDATE());

INSERT INTO tblYERollover (YearEnded, RolloverDT, UserId, AutoYN) VALUES (YEAR(GETDATE()) - 2, DATEADD(year, -1, GETDATE()), 1, 1);
GO
