-- Privacy_: 0 anybody, 1 a name, 2 the package password, 3 a user name and password of PackageUsers.
-- Bandwidth: bytes written to the visitor at a time (above 0). MaxDownloads 0: no limit.
CREATE TABLE Packages (GroupIdentifier INTEGER PRIMARY KEY, PackageName TEXT NOT NULL, Privacy_ INTEGER NOT NULL DEFAULT 0,
  PasswordValue TEXT NOT NULL DEFAULT '', Bandwidth INTEGER NOT NULL DEFAULT 65536, IsExpirationDate INTEGER NOT NULL DEFAULT 0,
  ExpirationDate DATETIME, InActive INTEGER NOT NULL DEFAULT 0, MaxDownloads INTEGER NOT NULL DEFAULT 0);
CREATE TABLE PackageUsers (UserID_ INTEGER PRIMARY KEY, GroupIdentifier INTEGER NOT NULL, UserName TEXT NOT NULL, Password TEXT NOT NULL);
-- ItemFullName: the full path of a file or a folder on the owner's machine.
CREATE TABLE Items (ItemIdentifier INTEGER PRIMARY KEY, GroupIdentifier INTEGER NOT NULL, ItemFullName TEXT NOT NULL);
CREATE TABLE HistoryEvents (EventTime DATETIME NOT NULL, EventAction TEXT NOT NULL, GroupIdentifier INTEGER, ItemIdentifier INTEGER,
  LoginUserName TEXT, EventID TEXT);
