-- Stand-in for the AppXtender archive database that the stand-in server (stubs/OleDb.vb) holds:
-- the xtender tables the program reads, in SQLite. Each application adds its index table ae_dtN
-- (docid, field1 ... fieldN, numobjects) and its page table ae_dlN (docid, pagenum, objectid).
CREATE TABLE ae_apps (appid INTEGER PRIMARY KEY, appname TEXT, dtname TEXT, dlname TEXT);
CREATE TABLE ae_paths (pathid INTEGER PRIMARY KEY, path TEXT);
