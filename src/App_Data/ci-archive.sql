-- Schema of the master database ci-archive.mdb (a SQLite file read through the OleDb stand-in),
-- at the state the code's patches leave it (DBVersion 11): the tables and columns the SQL in
-- DB/Master/*.vb reads and writes. Text compares without regard to case, as in Jet.
-- Create it once, when the file is missing:  sqlite3 <dir>/ci-archive.mdb < ci-archive.sql
BEGIN;

CREATE TABLE DBVersion (Version INTEGER NOT NULL);
INSERT INTO DBVersion (Version) VALUES (11);

-- One row: the global settings as XML (PreferencesTable).
CREATE TABLE Preferences (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Data TEXT COLLATE NOCASE
);

-- Per-mailbox settings as XML (UserPreferencesTable); UserPreferences2 is the backup copy
-- written under the same id.
CREATE TABLE UserPreferences (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    sAMAccountName varchar(255) COLLATE NOCASE,
    Data TEXT COLLATE NOCASE
);
CREATE TABLE UserPreferences2 (
    id INT,
    sAMAccountName varchar(255) COLLATE NOCASE,
    Data TEXT COLLATE NOCASE
);

-- The storages (StoragesTable): <Path>/<Name>.cis with its index <Path>/<Name>.cii.
CREATE TABLE Storages (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    UserPreferencesId INT,
    Path varchar(255) COLLATE NOCASE,
    Name varchar(255) COLLATE NOCASE,
    Description TEXT COLLATE NOCASE,
    Closed BIT,
    StorageSize DOUBLE,
    IndexSize DOUBLE,
    LastWriteTime DATE,
    StorageType varchar(32) COLLATE NOCASE DEFAULT 'ACCESS',
    LastCompactTime DATE NULL,
    ReceiveFrom DATE NULL,
    ReceiveTo DATE NULL,
    AppliedPatches TEXT COLLATE NOCASE NULL
);

CREATE TABLE FailedMessages (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    UserPreferencesId INT,
    MessageId TEXT COLLATE NOCASE,
    URL TEXT COLLATE NOCASE,
    Description TEXT COLLATE NOCASE,
    AttemptsCount INT,
    LastAttemptTime DATE
);

CREATE TABLE ArchiveHistory (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    UserPreferencesId INT NOT NULL,
    StartTime DATE NOT NULL,
    EndTime DATE NOT NULL,
    Saved INT NOT NULL,
    Deleted INT NOT NULL,
    Errors INT NOT NULL
);

CREATE TABLE UserRepresentative (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    UserId INT NOT NULL,
    UserRepresentativeId INT NOT NULL
);

-- UsersTable reads id, sAMAccountName and Language.
CREATE TABLE Users (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    sAMAccountName varchar(255) COLLATE NOCASE UNIQUE NOT NULL,
    [Language] varchar(255) COLLATE NOCASE NULL
);

CREATE TABLE UsersFourEyes (
    usr_id INTEGER PRIMARY KEY AUTOINCREMENT,
    sAMAccountName varchar(255) COLLATE NOCASE UNIQUE NOT NULL,
    [Language] varchar(255) COLLATE NOCASE NULL,
    pass varchar(255) COLLATE NOCASE NOT NULL,
    Notes TEXT COLLATE NOCASE
);

COMMIT;
