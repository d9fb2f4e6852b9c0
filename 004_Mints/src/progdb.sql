-- The tables of progdb.mdb that the service reads and writes (an SQLite file under Mono's OLE DB stand-in).
-- WAL lets one connection write while another still reads, as Jet does; the code relies on that.
PRAGMA journal_mode=WAL;
CREATE TABLE Settings (Server TEXT, UserID TEXT, Pass TEXT, Hours INTEGER, Minutes INTEGER);
CREATE TABLE Domains (URL TEXT, Disabled TEXT, IP TEXT, Method TEXT);
CREATE TABLE IP_Detection (Ident TEXT, Method TEXT, A_Index INTEGER, URL TEXT, Keyword TEXT, UserID TEXT, Password TEXT, IP TEXT, Status TEXT);
