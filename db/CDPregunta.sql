CREATE OR REPLACE FUNCTION SPI_PREGUNTA(IdFormato uuid, IdSeccion uuid, Nemotecnico varchar DEFAULT NULL,
    Glosa varchar DEFAULT NULL, Instrucciones varchar DEFAULT NULL, Obligatorio integer DEFAULT 0,
    OpcRpta varchar DEFAULT NULL, NumCol integer DEFAULT NULL, Longitud integer DEFAULT NULL,
    Decimales integer DEFAULT NULL, RutaImagen varchar DEFAULT NULL, Usuario varchar DEFAULT NULL,
    Condicional varchar DEFAULT NULL, Personalizado integer DEFAULT NULL, Minimo integer DEFAULT NULL,
    Maximo integer DEFAULT NULL, Steps integer DEFAULT NULL, Escala varchar DEFAULT NULL, IdCombo integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (
    INSERT INTO Pregunta (IdFormato, IdSeccion, Orden, Numero, Nemotecnico, Glosa, Instrucciones, Obligatorio, OpcRpta,
        NumCol, Longitud, Decimales, RutaImagen, UsuarioCreacion, Condicional, Personalizado, Minimo, Maximo, Steps,
        Escala, IdCombo)
    SELECT $1, $2,
        (SELECT coalesce(max(p.Orden), 0) + 1 FROM Pregunta p WHERE p.IdFormato = $1 AND p.IdSeccion = $2),
        (SELECT coalesce(max(p.Numero), 0) + 1 FROM Pregunta p WHERE p.IdFormato = $1),
        $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19
    RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPU_PREGUNTA(IdPregunta uuid, Nemotecnico varchar DEFAULT NULL, Glosa varchar DEFAULT NULL,
    Instrucciones varchar DEFAULT NULL, Obligatorio integer DEFAULT 0, OpcRpta varchar DEFAULT NULL,
    Longitud integer DEFAULT NULL, Decimales integer DEFAULT NULL, Condicional varchar DEFAULT NULL,
    Usuario varchar DEFAULT NULL, Personalizado integer DEFAULT NULL, NumCol integer DEFAULT NULL,
    Minimo integer DEFAULT NULL, Maximo integer DEFAULT NULL, Steps integer DEFAULT NULL, Escala varchar DEFAULT NULL,
    IdCombo integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (
    UPDATE Pregunta p SET Nemotecnico = $2, Glosa = $3, Instrucciones = $4, Obligatorio = $5, OpcRpta = $6,
        Longitud = $7, Decimales = $8, Condicional = $9, UsuarioModificacion = $10, Personalizado = $11, NumCol = $12,
        Minimo = $13, Maximo = $14, Steps = $15, Escala = $16, IdCombo = $17, FechaModificacion = now()
    WHERE p.IdPregunta = $1
    RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPS_PREGUNTA_UNICA(IdPregunta uuid)
RETURNS SETOF Pregunta LANGUAGE sql STABLE AS $$
SELECT * FROM Pregunta p WHERE p.IdPregunta = $1 $$;

-- Search: questions of the project's forms whose text (Glosa) or mnemonic contains the text; no text lists them all.
CREATE OR REPLACE FUNCTION SPS_PREGUNTA(TextoBuscar varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL)
RETURNS TABLE (IdPregunta uuid, IdFormato uuid, Titulo varchar, IdSeccion uuid, Seccion varchar, Nemotecnico varchar,
    Glosa varchar, OpcRpta varchar) LANGUAGE sql STABLE AS $$
SELECT p.IdPregunta, p.IdFormato, f.Titulo, p.IdSeccion, s.Descripcion, p.Nemotecnico, p.Glosa, p.OpcRpta
FROM Pregunta p
JOIN Formato f ON f.IdFormato = p.IdFormato
JOIN Seccion s ON s.IdFormato = p.IdFormato AND s.IdSeccion = p.IdSeccion
WHERE f.CodigoProyecto = $2
  AND (strpos(lower(p.Glosa), lower(coalesce($1, ''))) > 0 OR strpos(lower(p.Nemotecnico), lower(coalesce($1, ''))) > 0)
ORDER BY f.Titulo, s.Orden, p.Orden $$;

-- The mnemonic of the form's last question (highest Numero), the one a new question's mnemonic follows.
CREATE OR REPLACE FUNCTION SPS_NEMOTECNICO_PREGUNTA(IdFormato uuid)
RETURNS TABLE (Nemotecnico varchar) LANGUAGE sql STABLE AS $$
SELECT (SELECT p.Nemotecnico FROM Pregunta p WHERE p.IdFormato = $1
ORDER BY p.Numero DESC NULLS LAST, p.FechaCreacion DESC LIMIT 1) $$;

CREATE OR REPLACE FUNCTION SPS_OPCION_RESPUESTA()
RETURNS SETOF OpcionRespuesta LANGUAGE sql STABLE AS $$
SELECT * FROM OpcionRespuesta o WHERE o.Estado = 1 ORDER BY o.Descripcion $$;

CREATE OR REPLACE FUNCTION SPI_COPIA_PREGUNTA(IdPregunta uuid, IdFormatoDestino uuid, IdSeccionDestino uuid,
    IdUsuario varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
WITH q AS (
    INSERT INTO Pregunta (IdFormato, IdSeccion, Orden, Numero, Nemotecnico, Glosa, Instrucciones, Obligatorio, OpcRpta,
        NumCol, Longitud, Decimales, RutaImagen, Condicional, Personalizado, Minimo, Maximo, Steps, Escala, IdCombo,
        UsuarioCreacion)
    SELECT $2, $3,
        (SELECT coalesce(max(o.Orden), 0) + 1 FROM Pregunta o WHERE o.IdFormato = $2 AND o.IdSeccion = $3),
        (SELECT coalesce(max(o.Numero), 0) + 1 FROM Pregunta o WHERE o.IdFormato = $2),
        p.Nemotecnico, p.Glosa, p.Instrucciones, p.Obligatorio, p.OpcRpta, p.NumCol, p.Longitud, p.Decimales,
        p.RutaImagen, p.Condicional, p.Personalizado, p.Minimo, p.Maximo, p.Steps, p.Escala, p.IdCombo, $4
    FROM Pregunta p WHERE p.IdPregunta = $1
    RETURNING IdPregunta),
e AS (SELECT x.IdEtiqueta AS vieja, gen_random_uuid() AS nueva FROM Etiqueta x WHERE x.IdPregunta = $1),
ei AS (
    INSERT INTO Etiqueta (IdEtiqueta, IdPregunta, IdNemotecnico, Descripcion, Estado, UsuarioCreacion)
    SELECT e.nueva, q.IdPregunta, x.IdNemotecnico, x.Descripcion, x.Estado, $4
    FROM e JOIN Etiqueta x ON x.IdEtiqueta = e.vieja CROSS JOIN q
    RETURNING 1),
oi AS (
    INSERT INTO EtiquetaOpcion (IdEtiqueta, IdValor, Glosa, Orden, Estado)
    SELECT e.nueva, o.IdValor, o.Glosa, o.Orden, o.Estado FROM e JOIN EtiquetaOpcion o ON o.IdEtiqueta = e.vieja
    RETURNING 1),
ci AS (
    INSERT INTO EtiquetaOpcionControl (IdEtiqueta, IdValor, IdControl, Orden, IdAccion, Longitud, Decimales, IdCombo,
        Script, Label, Obligatorio)
    SELECT e.nueva, c.IdValor, c.IdControl, c.Orden, c.IdAccion, c.Longitud, c.Decimales, c.IdCombo, c.Script, c.Label,
        c.Obligatorio
    FROM e JOIN EtiquetaOpcionControl c ON c.IdEtiqueta = e.vieja
    RETURNING 1)
SELECT ((SELECT count(*) FROM q) + (SELECT count(*) FROM ei) + (SELECT count(*) FROM oi)
    + (SELECT count(*) FROM ci))::integer $$;

CREATE OR REPLACE FUNCTION SPU_PREGUNTA_SECCION(IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Orden integer)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (
    UPDATE Pregunta p SET Orden = $4, FechaModificacion = now()
    WHERE p.IdFormato = $1 AND p.IdSeccion = $2 AND p.IdPregunta = $3
    RETURNING 1)
SELECT count(*)::integer FROM x $$;

CREATE OR REPLACE FUNCTION SPD_PREGUNTA_SECCION(IdFormato uuid, IdSeccion uuid, IdPregunta uuid)
RETURNS integer LANGUAGE sql AS $$
WITH x AS (
    DELETE FROM Pregunta p WHERE p.IdFormato = $1 AND p.IdSeccion = $2 AND p.IdPregunta = $3
    RETURNING 1)
SELECT count(*)::integer FROM x $$;

-- For filling the form: the section's active questions (Estado = 1) in their order.
CREATE OR REPLACE FUNCTION SPS_PREGUNTA_SECCION(IdFormato uuid, IdSeccion uuid)
RETURNS SETOF Pregunta LANGUAGE sql STABLE AS $$
SELECT * FROM Pregunta p WHERE p.IdFormato = $1 AND p.IdSeccion = $2 AND p.Estado = 1 ORDER BY p.Orden $$;

-- For the form editor: every question of the section, active or not, in order, with its (first) label.
CREATE OR REPLACE FUNCTION SPS_PREGUNTA_SECCION_ADMIN(IdFormato uuid, IdSeccion uuid)
RETURNS TABLE (IdPregunta uuid, IdFormato uuid, IdSeccion uuid, Orden integer, Numero integer, Nemotecnico varchar,
    Glosa varchar, OpcRpta varchar, Obligatorio integer, Estado integer, IdEtiqueta uuid, Etiqueta varchar)
LANGUAGE sql STABLE AS $$
SELECT p.IdPregunta, p.IdFormato, p.IdSeccion, p.Orden, p.Numero, p.Nemotecnico, p.Glosa, p.OpcRpta, p.Obligatorio,
    p.Estado, e.IdEtiqueta, e.Descripcion
FROM Pregunta p
LEFT JOIN LATERAL (SELECT x.IdEtiqueta, x.Descripcion FROM Etiqueta x WHERE x.IdPregunta = p.IdPregunta
    ORDER BY x.FechaCreacion, x.IdEtiqueta LIMIT 1) e ON true
WHERE p.IdFormato = $1 AND p.IdSeccion = $2
ORDER BY p.Orden $$;

-- One row per question of the form, in section order then question order.
CREATE OR REPLACE FUNCTION SPS_PREGUNTA_TODOS_FORMATO(IdFormato uuid)
RETURNS TABLE (IdPregunta uuid, IdFormato uuid, IdSeccion uuid, Seccion varchar, Orden integer, Numero integer,
    Nemotecnico varchar, Glosa varchar, OpcRpta varchar, Obligatorio integer) LANGUAGE sql STABLE AS $$
SELECT p.IdPregunta, p.IdFormato, p.IdSeccion, s.Descripcion, p.Orden, p.Numero, p.Nemotecnico, p.Glosa, p.OpcRpta,
    p.Obligatorio
FROM Pregunta p JOIN Seccion s ON s.IdFormato = p.IdFormato AND s.IdSeccion = p.IdSeccion
WHERE p.IdFormato = $1
ORDER BY s.Orden, p.Orden $$;

-- One row per question and answer option of the form (a question without options once, with no IdValor), same order.
CREATE OR REPLACE FUNCTION SPS_PREGUNTA_TODOS_FORMATOX(IdFormato uuid)
RETURNS TABLE (IdPregunta uuid, IdFormato uuid, IdSeccion uuid, Seccion varchar, Orden integer, Numero integer,
    Nemotecnico varchar, Glosa varchar, OpcRpta varchar, IdEtiqueta uuid, IdValor varchar, Opcion varchar)
LANGUAGE sql STABLE AS $$
SELECT p.IdPregunta, p.IdFormato, p.IdSeccion, s.Descripcion, p.Orden, p.Numero, p.Nemotecnico, p.Glosa, p.OpcRpta,
    e.IdEtiqueta, o.IdValor, o.Glosa
FROM Pregunta p JOIN Seccion s ON s.IdFormato = p.IdFormato AND s.IdSeccion = p.IdSeccion
LEFT JOIN Etiqueta e ON e.IdPregunta = p.IdPregunta
LEFT JOIN EtiquetaOpcion o ON o.IdEtiqueta = e.IdEtiqueta
WHERE p.IdFormato = $1
ORDER BY s.Orden, p.Orden, e.IdEtiqueta, o.Orden $$;

-- Sex: the participant's latest answer in the project (by visit date, then header) to a question whose dropdown or label is 'Sexo' or whose mnemonic is SEXO.
CREATE OR REPLACE FUNCTION SPS_GENERO_FORMATO(PTID varchar, CodigoProyecto integer)
RETURNS TABLE (Codigo varchar, Sexo varchar, IdCabecera integer, FechaVisita timestamp) LANGUAGE sql STABLE AS $$
SELECT c.Codigo, d.Valor, c.IdCabecera, c.FechaVisita
FROM Cabecera c
JOIN Detalle d ON d.IdCabecera = c.IdCabecera
JOIN Pregunta p ON p.IdPregunta = d.IdPregunta
LEFT JOIN Combo k ON k.IdCombo = p.IdCombo
WHERE c.Codigo = $1 AND c.CodigoProyecto = $2 AND d.Valor IS NOT NULL
  AND (upper(k.Descripcion) = 'SEXO' OR upper(p.Nemotecnico) = 'SEXO'
       OR EXISTS (SELECT 1 FROM Etiqueta e WHERE e.IdPregunta = p.IdPregunta AND upper(e.Descripcion) = 'SEXO'))
ORDER BY c.FechaVisita DESC NULLS LAST, c.IdCabecera DESC
LIMIT 1 $$;
