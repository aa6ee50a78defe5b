-- Stand-in for the Document Pro database that the stand-in server (stubs/OleDb.vb) holds: the
-- tables and columns the program's SQL names, in SQLite. Options needs the row
-- ('resource_path', <folder that gets the Images tree>).
CREATE TABLE Options (OptionKey TEXT, OptionValue TEXT);
CREATE TABLE Departments (DeptID INTEGER PRIMARY KEY, DeptName TEXT);
CREATE TABLE Instruments (InstrumentID INTEGER PRIMARY KEY, Name TEXT, Code TEXT, IsDocumentType INTEGER, Active INTEGER, CanRelease INTEGER);
CREATE TABLE DeptInstruments (DeptInstrumentID INTEGER PRIMARY KEY, DeptID INTEGER, InstrumentID INTEGER);
CREATE TABLE Documents (DocID INTEGER PRIMARY KEY, DocNumber TEXT, DepartmentID INTEGER, Pages INTEGER, RecordDateTime TEXT, FileNumber TEXT, Notes TEXT, CreateDateTime TEXT);
CREATE TABLE DocInstruments (DocID INTEGER, InstrumentID INTEGER, Book TEXT, Page TEXT, IsPrimary INTEGER);
CREATE TABLE EventLog (Title TEXT, UserID INTEGER, EventDateTime TEXT, Details TEXT, ItemType INTEGER, ItemID INTEGER, Workstation TEXT);
CREATE TABLE Images (ImageID INTEGER PRIMARY KEY, DocID INTEGER, RelativePath TEXT, FileName TEXT, PageNumber INTEGER);
CREATE TABLE Legals (DocID INTEGER, CityID INTEGER, SubdivisionID INTEGER, Twp TEXT, Rge TEXT, Sec TEXT, Notes TEXT);
CREATE TABLE Cities (CityID INTEGER PRIMARY KEY, CityName TEXT);
CREATE TABLE Subdivisions (SubdivisionID INTEGER PRIMARY KEY, CityID INTEGER, SubdivisionName TEXT);
CREATE TABLE Parties (DocID INTEGER, PartyName TEXT, PartyType INTEGER, SortOrder INTEGER);
