-- EDOKA database of the service, and the document-type mapping that Connectionstring_DokTypMapping
-- names (both may be one database).
CREATE TABLE dokument (
    dokumentid NVARCHAR(50) NOT NULL PRIMARY KEY,
    dokumentname NVARCHAR(255) NOT NULL,
    dokumenttypnr INT NOT NULL,
    bpnummer NVARCHAR(50),
    personnummer NVARCHAR(50),
    dokumentdatum DATETIME,
    bck BIT NOT NULL DEFAULT 0,
    barcodenr NVARCHAR(50),
    archivieren BIT NOT NULL DEFAULT 0,
    statusnr INT,
    dokument VARBINARY(MAX)
);
CREATE TABLE dokument_status (
    dokument_statusnr INT NOT NULL PRIMARY KEY,
    dokumentid NVARCHAR(50) NOT NULL,
    status_bezeichnungnr INT NOT NULL
);
CREATE TABLE dokument_status_historie (
    dokument_statusnr INT NOT NULL,
    dokumentid NVARCHAR(50) NOT NULL,
    datum DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE dokument_attribut (
    dokumentid NVARCHAR(50) NOT NULL,
    fieldname NVARCHAR(100) NOT NULL,
    fieldvalue NVARCHAR(MAX)
);
-- One row per transfer; fehler '0' marks the document as done.
CREATE TABLE il_journal (
    dokumentid NVARCHAR(50) NOT NULL,
    response NVARCHAR(MAX),
    fehler NVARCHAR(1) NOT NULL,
    datum DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);
CREATE TABLE doktyp_mapping (
    dokumenttypnr INT NOT NULL PRIMARY KEY,
    onbase_dokumenttyp NVARCHAR(100) NOT NULL
);
