CREATE OR REPLACE FUNCTION SPI_ETIQUETA(IdPregunta text DEFAULT NULL, IdNemotecnico varchar DEFAULT NULL,
    Descripcion varchar DEFAULT NULL, cUsuario varchar DEFAULT NULL)
RETURNS SETOF Etiqueta LANGUAGE sql AS $$
INSERT INTO Etiqueta (IdPregunta, IdNemotecnico, Descripcion, UsuarioCreacion)
VALUES (NULLIF($1, '')::uuid, $2, $3, $4)
RETURNING * $$;

CREATE OR REPLACE FUNCTION SPU_ETIQUETA(IdEtiqueta uuid, Descripcion varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (UPDATE Etiqueta e SET Descripcion = $2 WHERE e.IdEtiqueta = $1 RETURNING 1)
SELECT count(*)::integer FROM x $$;

-- Search: labels of the project's questions whose description or mnemonic contains the text; no text lists them all.
CREATE OR REPLACE FUNCTION SPS_ETIQUETA(TextoBuscar varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL)
RETURNS TABLE (IdEtiqueta uuid, IdPregunta uuid, IdNemotecnico varchar, Descripcion varchar, Estado integer,
    IdFormato uuid, Glosa varchar) LANGUAGE sql STABLE AS $$
SELECT e.IdEtiqueta, e.IdPregunta, e.IdNemotecnico, e.Descripcion, e.Estado, p.IdFormato, p.Glosa
FROM Etiqueta e
JOIN Pregunta p ON p.IdPregunta = e.IdPregunta
JOIN Formato f ON f.IdFormato = p.IdFormato
WHERE f.CodigoProyecto = $2
  AND (strpos(lower(e.Descripcion), lower(coalesce($1, ''))) > 0
       OR strpos(lower(e.IdNemotecnico), lower(coalesce($1, ''))) > 0)
ORDER BY e.Descripcion, e.FechaCreacion $$;

CREATE OR REPLACE FUNCTION SPS_ETIQUETA_UNICA(IdEtiqueta uuid)
RETURNS SETOF Etiqueta LANGUAGE sql STABLE AS $$
SELECT * FROM Etiqueta e WHERE e.IdEtiqueta = $1 $$;

CREATE OR REPLACE FUNCTION SPS_ETIQUETA_PREGUNTA(IdPregunta uuid)
RETURNS SETOF Etiqueta LANGUAGE sql STABLE AS $$
SELECT * FROM Etiqueta e WHERE e.IdPregunta = $1 ORDER BY e.FechaCreacion, e.IdEtiqueta $$;

CREATE OR REPLACE FUNCTION SPI_ETIQUETA_OPCION(IdEtiqueta uuid, IdValor varchar, Glosa varchar DEFAULT NULL,
    Orden integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (INSERT INTO EtiquetaOpcion (IdEtiqueta, IdValor, Glosa, Orden) VALUES ($1, $2, $3, $4) RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPU_ETIQUETA_OPCION(IdEtiqueta uuid, IdValor varchar, Glosa varchar DEFAULT NULL,
    Orden integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (UPDATE EtiquetaOpcion o SET Glosa = $3, Orden = $4 WHERE o.IdEtiqueta = $1 AND o.IdValor = $2 RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPD_ETIQUETA_OPCIONES(IdEtiqueta uuid, IdValor varchar)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (DELETE FROM EtiquetaOpcion o WHERE o.IdEtiqueta = $1 AND o.IdValor = $2 RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPS_ETIQUETA_OPCIONES(IdEtiqueta uuid)
RETURNS SETOF EtiquetaOpcion LANGUAGE sql STABLE AS $$
SELECT * FROM EtiquetaOpcion o WHERE o.IdEtiqueta = $1 ORDER BY o.Orden, o.IdValor $$;

CREATE OR REPLACE FUNCTION SPS_OPCION_ETIQUETA_PREGUNTA(IdPregunta uuid)
RETURNS TABLE (IdEtiqueta uuid, IdValor varchar, Glosa varchar, Orden integer, Estado integer) LANGUAGE sql STABLE AS $$
SELECT o.IdEtiqueta, o.IdValor, o.Glosa, o.Orden, o.Estado
FROM Etiqueta e JOIN EtiquetaOpcion o ON o.IdEtiqueta = e.IdEtiqueta
WHERE e.IdPregunta = $1
ORDER BY e.FechaCreacion, e.IdEtiqueta, o.Orden, o.IdValor $$;

CREATE OR REPLACE FUNCTION SPI_ETIQUETAOPCIONES_CONTROL(IdEtiqueta uuid, IdValor varchar, IdControl integer,
    Orden integer DEFAULT NULL, IdAccion varchar DEFAULT NULL, Longitud integer DEFAULT NULL,
    Decimales integer DEFAULT NULL, IdCombo integer DEFAULT NULL, Script varchar DEFAULT NULL,
    Label varchar DEFAULT NULL, Obligatorio integer DEFAULT 0)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (
    INSERT INTO EtiquetaOpcionControl (IdEtiqueta, IdValor, IdControl, Orden, IdAccion, Longitud, Decimales, IdCombo,
        Script, Label, Obligatorio)
    VALUES ($1, $2, $3, $4, NULLIF($5, ''), $6, $7, $8, $9, $10, $11)
    RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPD_ETIQUETAOPCIONES_CONTROL(IdEtiqueta uuid, IdValor varchar)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (DELETE FROM EtiquetaOpcionControl c WHERE c.IdEtiqueta = $1 AND c.IdValor = $2 RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPS_CONTROLES(IdEtiqueta uuid, IdValor varchar)
RETURNS TABLE (IdEtiqueta uuid, IdValor varchar, IdControl integer, Control varchar, Orden integer, IdAccion varchar,
    Longitud integer, Decimales integer, IdCombo integer, Script varchar, Label varchar, Obligatorio integer)
LANGUAGE sql STABLE AS $$
SELECT c.IdEtiqueta, c.IdValor, c.IdControl, k.Descripcion, c.Orden, c.IdAccion, c.Longitud, c.Decimales, c.IdCombo,
    c.Script, c.Label, c.Obligatorio
FROM EtiquetaOpcionControl c JOIN Control k ON k.IdControl = c.IdControl
WHERE c.IdEtiqueta = $1 AND c.IdValor = $2
ORDER BY c.Orden, c.IdControl $$;

-- The active dropdown lists (Estado = 1), for choosing one for a control.
CREATE OR REPLACE FUNCTION SPS_COMBO()
RETURNS TABLE (IdCombo integer, Descripcion varchar) LANGUAGE sql STABLE AS $$
SELECT k.IdCombo, k.Descripcion FROM Combo k WHERE k.Estado = 1 ORDER BY k.Descripcion, k.IdCombo $$;

CREATE OR REPLACE FUNCTION SPS_SCRIPT()
RETURNS SETOF Script LANGUAGE sql STABLE AS $$
SELECT * FROM Script s WHERE s.Estado = 1 ORDER BY s.Nombre $$;

CREATE OR REPLACE FUNCTION SPI_PREGUNTA_OCULTA(IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdValor varchar,
    Script varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (INSERT INTO PreguntaOculta (IdFormato, IdSeccion, IdPregunta, IdValor, Script) VALUES ($1, $2, $3, $4, $5)
    RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPD_PREGUNTA_OCULTA(IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdValor varchar)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (
    DELETE FROM PreguntaOculta r
    WHERE r.IdFormato = $1 AND r.IdSeccion = $2 AND r.IdPregunta = $3 AND r.IdValor = $4
    RETURNING 1)
SELECT count(*)::integer FROM x $$;

-- The question's hidden-question rules (answer value and script), with the text of that value's option where it has one.
CREATE OR REPLACE FUNCTION SPS_OPCION_PREGUNTA_OCULTA(IdFormato uuid, IdSeccion uuid, IdPregunta uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdValor varchar, Script varchar, Glosa varchar)
LANGUAGE sql STABLE AS $$
SELECT r.IdFormato, r.IdSeccion, r.IdPregunta, r.IdValor, r.Script,
    (SELECT o.Glosa FROM Etiqueta e JOIN EtiquetaOpcion o ON o.IdEtiqueta = e.IdEtiqueta
     WHERE e.IdPregunta = r.IdPregunta AND o.IdValor = r.IdValor ORDER BY e.FechaCreacion LIMIT 1)
FROM PreguntaOculta r
WHERE r.IdFormato = $1 AND r.IdSeccion = $2 AND r.IdPregunta = $3
ORDER BY r.IdValor $$;
