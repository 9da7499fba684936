-- SQL version script of a company database, run by VersionSql.Aplicar one batch at a time.
-- The SII session table that sii_sesion reads and writes, one row per RUT.
IF OBJECT_ID('sii_sesion', 'U') IS NULL
    CREATE TABLE sii_sesion (
        rut VARCHAR(20) NOT NULL CONSTRAINT PK_sii_sesion PRIMARY KEY,
        fecha_uso DATETIME NOT NULL,
        sesion NVARCHAR(MAX) NULL
    )
;GO
