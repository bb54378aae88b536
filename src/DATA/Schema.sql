-- Builds DATA/DB.sdf beside the built program (see App.vbproj).
CREATE TABLE tblAgent (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Name TEXT,
    Address TEXT,
    FlagStatus INTEGER DEFAULT 1,
    EntryBy TEXT,
    EntryDate TEXT,
    UpdateBy TEXT,
    UpdateDate TEXT,
    RemoveBy TEXT,
    RemoveDate TEXT
);

CREATE TABLE tblLedger (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Name TEXT,
    Province TEXT,
    Town TEXT,
    Barangay TEXT,
    Street TEXT,
    Landmark TEXT,
    Unit TEXT,
    Price REAL,
    PaymentType TEXT,
    DueDate TEXT,
    CCANumber TEXT,
    ContactNumber TEXT,
    AgentId INTEGER,
    EntryBy TEXT,
    EntryDate TEXT
);

CREATE TABLE tblUser (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Username TEXT,
    Password TEXT,
    Name TEXT,
    UserType TEXT,
    EntryBy TEXT,
    EntryDate TEXT
);

CREATE TABLE tblCompany (
    Name TEXT
);

INSERT INTO tblCompany (Name) VALUES ('COMPANY NAME');
