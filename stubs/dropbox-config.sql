-- Stand-in for the Dropbox client's settings database (the client is a host program and is not
-- rebuilt): only the table DropboxPath reads and writes. Make one with
--   sqlite3 dropbox.db < stubs/dropbox-config.sql
CREATE TABLE config (key TEXT PRIMARY KEY, value TEXT);
