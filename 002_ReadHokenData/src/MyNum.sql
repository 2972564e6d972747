-- ReadHokenData's database (CJACCESS2), the file MyNum.mdb in the data folder:
--   sqlite3 <data folder>/MyNum.mdb < MyNum.sql
CREATE TABLE MyNumState (Process INTEGER, ProcessExecutionTime TEXT, AuthenticationSession TEXT,
  IdToken TEXT, AccessToken TEXT, RefreshToken TEXT, ExpiresIn TEXT);
CREATE TABLE MyNumResponse (ResponseNo INTEGER PRIMARY KEY, ErrorFlag INTEGER, HTTPStatusCode TEXT,
  Result TEXT, ErrorCode TEXT, ErrorMessage TEXT, HistoryDataCount TEXT, ArbitraryIdentifier TEXT,
  ProcessExecutionTime TEXT);
CREATE TABLE MyNumRes104 (ResNo INTEGER PRIMARY KEY, ProcessExecutionTime TEXT, HistoryDataCount TEXT,
  ResText TEXT);
