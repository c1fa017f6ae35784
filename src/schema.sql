-- The tables that ClsData's own SQL names, for SQL Server and for the stand-in in stubs/.
CREATE TABLE Word (
    ID INT NOT NULL,
    WD NVARCHAR(50) NOT NULL UNIQUE,
    PH NVARCHAR(100) NULL,
    SH NVARCHAR(100) NULL,
    PT NVARCHAR(100) NULL,
    ST NVARCHAR(100) NULL
);
CREATE TABLE config (
    KeyNm NVARCHAR(50) NOT NULL PRIMARY KEY,
    KeyVAL INT NOT NULL
);
INSERT INTO config (KeyNm, KeyVAL) VALUES ('cuUserNo', 1);
