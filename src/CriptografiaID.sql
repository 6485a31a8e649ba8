-- Schema of the recipients' database, PostgreSQL form (it stands in for SQL Server).
-- Persistencia calls the functions below as stored procedures; unquoted names fold to lower case.

CREATE TABLE destinatarios (
    nombre varchar(255) PRIMARY KEY,
    llave  text NOT NULL
);

CREATE TABLE certificados (
    usrid       varchar(255) NOT NULL,
    certificado text NOT NULL
);

CREATE FUNCTION CRIPID_SP_ObtenerLlavePublica(p_nombre text) RETURNS TABLE (llavepublica text)
    AS $$ SELECT llave FROM destinatarios WHERE nombre = p_nombre $$ LANGUAGE sql;

CREATE FUNCTION CRIPID_SP_ObtenerDestinatarios() RETURNS TABLE (nombredestinatario varchar)
    AS $$ SELECT nombre FROM destinatarios ORDER BY nombre $$ LANGUAGE sql;

CREATE FUNCTION CRIPID_SP_ObtenerCertificado(p_usrid text) RETURNS TABLE (certificadousuario text)
    AS $$ SELECT certificado FROM certificados WHERE usrid = p_usrid $$ LANGUAGE sql;

CREATE FUNCTION CRIPID_SP_AltaDestinatario(p_nombre text, p_llave text) RETURNS void
    AS $$ INSERT INTO destinatarios (nombre, llave) VALUES (p_nombre, p_llave) $$ LANGUAGE sql;

CREATE FUNCTION CRIPID_SP_BajaDestinatario(p_nombre text) RETURNS void
    AS $$ DELETE FROM destinatarios WHERE nombre = p_nombre $$ LANGUAGE sql;

CREATE FUNCTION CRIPID_SP_CambioDestinatario(p_nombre text, p_llave text) RETURNS void
    AS $$ UPDATE destinatarios SET llave = p_llave WHERE nombre = p_nombre $$ LANGUAGE sql;
