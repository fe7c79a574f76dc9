CREATE TABLE PasswordLists (
    PasswordListID INTEGER PRIMARY KEY,
    PasswordList TEXT NOT NULL,
    ImageFileName TEXT
);

CREATE TABLE Auditing (
    AuditID INTEGER PRIMARY KEY,
    DateTime TEXT NOT NULL,
    Activity TEXT NOT NULL,
    Description TEXT NOT NULL,
    PasswordListID INTEGER,
    PasswordID INTEGER
);
