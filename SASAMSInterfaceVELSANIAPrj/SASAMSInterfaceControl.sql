-- Control database of the interface (SASAMSInterfaceControlSchool.mdb, ...POP.mdb, ...Province.mdb share this layout).
CREATE TABLE SchoolDatabases (
  SchoolDatabaseID INTEGER PRIMARY KEY AUTOINCREMENT,
  SchoolDatabaseEMISCode TEXT COLLATE NOCASE,
  SchoolDatabaseDeploymentCode TEXT COLLATE NOCASE,
  SchoolDatabaseDeploymentDate DATETIME,
  SchoolDatabaseExtractionDate DATETIME,
  SchoolDatabaseFeedbackDate DATETIME,
  SchoolDatabaseExtractionFlag YESNO,
  SchoolDatabaseFeedbackFlag YESNO,
  SchoolDatabaseRecoveryMode1 YESNO,
  SchoolDatabaseRecoveryMode2 YESNO,
  SchoolDatabaseRecoveryMode3 YESNO
);

CREATE TABLE TransactionFiles (
  TransactionFileID INTEGER PRIMARY KEY AUTOINCREMENT,
  TransactionFileEmisCode TEXT COLLATE NOCASE,
  TransactionFileCode TEXT COLLATE NOCASE,
  TransactionFileName TEXT COLLATE NOCASE,
  TransactionFileSeqNo INTEGER
);
