-- The tables and columns that the Duo page's data layer uses.
CREATE TABLE PasswordLists (
    PasswordListID INTEGER PRIMARY KEY,
    PasswordList TEXT NOT NULL,
    ImageFileName TEXT NOT NULL DEFAULT ''
);

CREATE TABLE SystemSettings (
    DuoIntegrationKey TEXT NOT NULL,
    DuoSecretKey TEXT NOT NULL,
    DuoAPIHostName TEXT NOT NULL
);

CREATE TABLE Auditing (
    AuditID INTEGER PRIMARY KEY,
    DateTime TEXT NOT NULL,
    Activity TEXT NOT NULL,
    Description TEXT NOT NULL,
    PasswordListID INTEGER NOT NULL,
    PasswordID INTEGER NOT NULL
);
