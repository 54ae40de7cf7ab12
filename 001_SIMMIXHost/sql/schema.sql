-- Tables that the launcher reads.
-- ENTORNOS: the environment constants that Constantes_Entorno.inicializar loads (URL_DESCARGAS,
-- the address the product's files are downloaded from: {URL_DESCARGAS}{producto}/{version}/{producto}.zip).
CREATE TABLE ENTORNOS (
    NOMBRE NVARCHAR(100) NOT NULL PRIMARY KEY,
    VALOR NVARCHAR(1000)
);
-- VERSIONES: every published version of each product; the newest is the one with the highest ID.
CREATE TABLE VERSIONES (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    PRODUCTO NVARCHAR(50) NOT NULL,
    VERSION NVARCHAR(50) NOT NULL,
    HASH NVARCHAR(128)
);
