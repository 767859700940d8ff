-- FechaVisita comes as text of up to 10 characters: dd/mm/yyyy, or an ISO date (yyyy-mm-dd).
CREATE OR REPLACE FUNCTION SPI_CABECERA(Codigo varchar DEFAULT NULL, FechaVisita varchar DEFAULT NULL, CodigoGrupoVisita integer DEFAULT NULL,
    CodigoVisita integer DEFAULT NULL, Nombres varchar DEFAULT NULL, IdFormato uuid DEFAULT NULL, CodigoLocal integer DEFAULT NULL,
    CodigoProyecto integer DEFAULT NULL, CodigoUsuario varchar DEFAULT NULL, logStatus integer DEFAULT NULL, Completo integer DEFAULT NULL)
RETURNS TABLE (IdCabecera integer) LANGUAGE sql SET datestyle = 'ISO, DMY' AS $$
    WITH c AS (
        INSERT INTO Cabecera (Codigo, FechaVisita, CodigoGrupoVisita, CodigoVisita, Nombres, IdFormato, CodigoLocal, CodigoProyecto,
                              CodigoUsuario, logStatus, Completo)
        VALUES ($1, NULLIF($2, '')::timestamp, $3, $4, $5, $6, $7, $8, $9, $10, $11)
        RETURNING *
    ), l AS (
        INSERT INTO CabeceraLog (IdCabecera, Codigo, FechaVisita, CodigoGrupoVisita, CodigoVisita, IdFormato, CodigoLocal, CodigoProyecto,
                                 CodigoUsuario, logStatus, Completo, Accion)
        SELECT c.IdCabecera, c.Codigo, c.FechaVisita, c.CodigoGrupoVisita, c.CodigoVisita, c.IdFormato, c.CodigoLocal, c.CodigoProyecto,
               c.CodigoUsuario, c.logStatus, c.Completo, 'INSERT' FROM c
    )
    SELECT c.IdCabecera FROM c
$$;

-- Returns the headers updated (its log row is not counted); FechaVisita as in SPI_CABECERA.
CREATE OR REPLACE FUNCTION SPU_CABECERA(IdCabecera integer DEFAULT NULL, Codigo varchar DEFAULT NULL, FechaVisita varchar DEFAULT NULL,
    CodigoGrupoVisita integer DEFAULT NULL, CodigoVisita integer DEFAULT NULL, Nombres varchar DEFAULT NULL, IdFormato uuid DEFAULT NULL,
    CodigoLocal integer DEFAULT NULL, CodigoProyecto integer DEFAULT NULL, CodigoUsuario varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql SET datestyle = 'ISO, DMY' AS $$
    WITH c AS (
        UPDATE Cabecera SET Codigo = $2,
               FechaVisita = NULLIF($3, '')::timestamp,
               CodigoGrupoVisita = $4, CodigoVisita = $5, Nombres = $6, IdFormato = $7, CodigoLocal = $8, CodigoProyecto = $9,
               UsuarioModificacion = $10, FechaModificacion = now()
        WHERE IdCabecera = $1
        RETURNING *
    ), l AS (
        INSERT INTO CabeceraLog (IdCabecera, Codigo, FechaVisita, CodigoGrupoVisita, CodigoVisita, IdFormato, CodigoLocal, CodigoProyecto,
                                 CodigoUsuario, logStatus, Completo, Accion)
        SELECT c.IdCabecera, c.Codigo, c.FechaVisita, c.CodigoGrupoVisita, c.CodigoVisita, c.IdFormato, c.CodigoLocal, c.CodigoProyecto,
               c.UsuarioModificacion, c.logStatus, c.Completo, 'UPDATE' FROM c
    )
    SELECT count(*)::integer FROM c
$$;

CREATE OR REPLACE FUNCTION SPS_CODIGO_DUPLICADO(PTID varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL, CodigoLocal integer DEFAULT NULL)
RETURNS TABLE (IdCabecera integer, Codigo varchar, FechaVisita timestamp, CodigoGrupoVisita integer, CodigoVisita integer, Nombres varchar,
               IdFormato uuid, CodigoLocal integer, CodigoProyecto integer) LANGUAGE sql AS $$
    SELECT c.IdCabecera, c.Codigo, c.FechaVisita, c.CodigoGrupoVisita, c.CodigoVisita, c.Nombres, c.IdFormato, c.CodigoLocal, c.CodigoProyecto
    FROM Cabecera c WHERE c.Codigo = $1 AND c.CodigoProyecto = $2 AND c.CodigoLocal = $3
    ORDER BY c.IdCabecera
$$;

-- Free: an active registered code of the site and project that no header of that site and project has as Codigo.
CREATE OR REPLACE FUNCTION SPS_LISTAR_PTIDS_LIBRE(CodigoLocal integer, CodigoProyecto integer)
RETURNS TABLE (CodigoLocal integer, CodigoProyecto integer, Numero varchar) LANGUAGE sql AS $$
    SELECT i.CodigoLocal, i.CodigoProyecto, i.Numero FROM CodigoIden i
    WHERE i.CodigoLocal = $1 AND i.CodigoProyecto = $2 AND COALESCE(i.Estado, 1) = 1
      AND NOT EXISTS (SELECT 1 FROM Cabecera c WHERE c.Codigo = i.Numero AND c.CodigoLocal = i.CodigoLocal AND c.CodigoProyecto = i.CodigoProyecto)
    ORDER BY i.Numero
$$;

CREATE OR REPLACE FUNCTION SPS_LOG_FORMATO_X_VISITA(IdFormato uuid DEFAULT NULL, Codigo varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL,
    CodigoGrupoVisita integer DEFAULT NULL, CodigoVisita integer DEFAULT NULL)
RETURNS TABLE (IdCabeceraLog integer, IdCabecera integer, Codigo varchar, FechaVisita timestamp, CodigoGrupoVisita integer, CodigoVisita integer,
               IdFormato uuid, CodigoLocal integer, CodigoProyecto integer, CodigoUsuario varchar, logStatus integer, Completo integer,
               Accion varchar, Fecha timestamp) LANGUAGE sql AS $$
    SELECT l.IdCabeceraLog, l.IdCabecera, l.Codigo, l.FechaVisita, l.CodigoGrupoVisita, l.CodigoVisita, l.IdFormato, l.CodigoLocal,
           l.CodigoProyecto, l.CodigoUsuario, l.logStatus, l.Completo, l.Accion, l.Fecha
    FROM CabeceraLog l
    WHERE l.IdFormato = $1 AND l.Codigo = $2 AND l.CodigoProyecto = $3 AND l.CodigoGrupoVisita = $4 AND l.CodigoVisita = $5
    ORDER BY l.Fecha, l.IdCabeceraLog
$$;

CREATE OR REPLACE FUNCTION SPI_DETALLE(IdCabecera integer DEFAULT NULL, IdFormato uuid DEFAULT NULL, IdSeccion uuid DEFAULT NULL,
    IdPregunta uuid DEFAULT NULL, Valor varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO Detalle (IdCabecera, IdFormato, IdSeccion, IdPregunta, Valor) VALUES ($1, $2, $3, $4, NULLIF($5, '')) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_DETALLE(IdCabecera integer DEFAULT NULL, IdFormato uuid DEFAULT NULL, IdSeccion uuid DEFAULT NULL, IdPregunta uuid DEFAULT NULL)
RETURNS TABLE (IdCabecera integer, IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Valor varchar) LANGUAGE sql AS $$
    SELECT d.IdCabecera, d.IdFormato, d.IdSeccion, d.IdPregunta, d.Valor FROM Detalle d
    WHERE d.IdCabecera = $1 AND d.IdFormato = $2 AND d.IdSeccion = $3 AND d.IdPregunta = $4
$$;

CREATE OR REPLACE FUNCTION SPD_DETALLE(IdCabecera integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM Detalle d WHERE d.IdCabecera = $1 RETURNING 1) SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPI_DETALLE_VALOR(IdCabecera integer DEFAULT NULL, IdFormato uuid DEFAULT NULL, IdSeccion uuid DEFAULT NULL,
    IdPregunta uuid DEFAULT NULL, IdValor varchar DEFAULT NULL, IdControl integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO DetalleValor (IdCabecera, IdFormato, IdSeccion, IdPregunta, IdValor, IdControl) VALUES ($1, $2, $3, $4, $5, $6) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_DETALLE_VALOR(IdCabecera integer DEFAULT NULL, IdFormato uuid DEFAULT NULL, IdSeccion uuid DEFAULT NULL,
    IdPregunta uuid DEFAULT NULL, IdValor varchar DEFAULT NULL, IdControl integer DEFAULT NULL, Comentario varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE DetalleValor d SET Comentario = $7
        WHERE d.IdCabecera = $1 AND d.IdFormato = $2 AND d.IdSeccion = $3 AND d.IdPregunta = $4 AND d.IdValor = $5 AND d.IdControl = $6
        RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_DETALLE_VALOR(IdCabecera integer DEFAULT NULL, IdFormato uuid DEFAULT NULL, IdSeccion uuid DEFAULT NULL, IdPregunta uuid DEFAULT NULL)
RETURNS TABLE (IdCabecera integer, IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdValor varchar, IdControl integer, Comentario varchar)
LANGUAGE sql AS $$
    SELECT d.IdCabecera, d.IdFormato, d.IdSeccion, d.IdPregunta, d.IdValor, d.IdControl, d.Comentario FROM DetalleValor d
    WHERE d.IdCabecera = $1 AND d.IdFormato = $2 AND d.IdSeccion = $3 AND d.IdPregunta = $4
    ORDER BY d.IdValor, d.IdControl
$$;

CREATE OR REPLACE FUNCTION SPD_DETALLE_VALOR(IdCabecera integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM DetalleValor d WHERE d.IdCabecera = $1 RETURNING 1) SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPI_VALIDACION_FORMATO(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, TipoError integer DEFAULT NULL,
    TipoValidacion integer DEFAULT NULL, Expresion varchar DEFAULT NULL, Mensaje varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO ValidacionFormato (IdFormato, Control, TipoError, TipoValidacion, Expresion, Mensaje) VALUES ($1, $2, $3, $4, $5, $6) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_VALIDACION_FORMATO(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, TipoError integer DEFAULT NULL,
    TipoValidacion integer DEFAULT NULL, Expresion varchar DEFAULT NULL, Mensaje varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE ValidacionFormato v SET TipoValidacion = $4, Expresion = $5, Mensaje = $6
        WHERE v.IdFormato = $1 AND v.Control = $2 AND v.TipoError = $3 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPI_VALIDACION_FORMATO_CONTROL(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, TipoError integer DEFAULT NULL,
    ControlExpr varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO ValidacionFormatoControl (IdFormato, Control, TipoError, ControlExpr) VALUES ($1, $2, $3, $4) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_VALIDACION_FORMATO_CONTROL(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, TipoError integer DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, Control varchar, TipoError integer, ControlExpr varchar) LANGUAGE sql AS $$
    SELECT v.IdFormato, v.Control, v.TipoError, v.ControlExpr FROM ValidacionFormatoControl v
    WHERE v.IdFormato = $1 AND v.Control = $2 AND v.TipoError = $3
    ORDER BY v.ControlExpr
$$;

-- A visit group or visit left out stores NULL for both: the rule then reads the answer of the same visit.
CREATE OR REPLACE FUNCTION SPI_VALIDACION_FORMATO_DETALLE(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, TipoError integer DEFAULT NULL,
    ControlD varchar DEFAULT NULL, IdFormatoD text DEFAULT NULL, IdSeccionD text DEFAULT NULL, IdPreguntaD text DEFAULT NULL,
    GrupoVisita integer DEFAULT NULL, NumeroVisita integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        INSERT INTO ValidacionFormatoDetalle (IdFormato, Control, TipoError, ControlD, IdFormatoD, IdSeccionD, IdPreguntaD, GrupoVisita, NumeroVisita)
        VALUES ($1, $2, $3, $4, NULLIF($5, '')::uuid, NULLIF($6, '')::uuid, NULLIF($7, '')::uuid,
                CASE WHEN $9 IS NOT NULL THEN $8 END, CASE WHEN $8 IS NOT NULL THEN $9 END)
        RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPI_VALIDACION_FORMATO_DETALLE_VALOR(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, TipoError integer DEFAULT NULL,
    ControlD varchar DEFAULT NULL, IdFormatoD text DEFAULT NULL, IdSeccionD text DEFAULT NULL, IdPreguntaD text DEFAULT NULL,
    Valor varchar DEFAULT NULL, IdControl integer DEFAULT NULL, GrupoVisita integer DEFAULT NULL, NumeroVisita integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        INSERT INTO ValidacionFormatoDetalleValor (IdFormato, Control, TipoError, ControlD, IdFormatoD, IdSeccionD, IdPreguntaD, Valor, IdControl,
                                                   GrupoVisita, NumeroVisita)
        VALUES ($1, $2, $3, $4, NULLIF($5, '')::uuid, NULLIF($6, '')::uuid, NULLIF($7, '')::uuid, $8, $9,
                CASE WHEN $11 IS NOT NULL THEN $10 END, CASE WHEN $10 IS NOT NULL THEN $11 END)
        RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

-- Each rule with the participant's answer to its target question (target form NULL: the rule's form); NULL visit: one row per visit answered.
CREATE OR REPLACE FUNCTION SPS_VALIDACION_FORMATO_DETALLE(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, TipoError integer DEFAULT NULL,
    PTID varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, Control varchar, TipoError integer, ControlD varchar, IdFormatoD uuid, IdSeccionD uuid, IdPreguntaD uuid,
               GrupoVisita integer, NumeroVisita integer, IdCabecera integer, CodigoGrupoVisita integer, CodigoVisita integer, Valor varchar)
LANGUAGE sql AS $$
    SELECT v.IdFormato, v.Control, v.TipoError, v.ControlD, v.IdFormatoD, v.IdSeccionD, v.IdPreguntaD, v.GrupoVisita, v.NumeroVisita,
           c.IdCabecera, c.CodigoGrupoVisita, c.CodigoVisita, d.Valor
    FROM ValidacionFormatoDetalle v
    LEFT JOIN (Cabecera c JOIN Detalle d ON d.IdCabecera = c.IdCabecera)
      ON c.Codigo = $4 AND c.CodigoProyecto = $5 AND d.IdFormato = COALESCE(v.IdFormatoD, v.IdFormato)
     AND d.IdSeccion = v.IdSeccionD AND d.IdPregunta = v.IdPreguntaD
     AND (v.GrupoVisita IS NULL OR (c.CodigoGrupoVisita = v.GrupoVisita AND c.CodigoVisita = v.NumeroVisita))
    WHERE v.IdFormato = $1 AND v.Control = $2 AND v.TipoError = $3
    ORDER BY v.ControlD, c.CodigoGrupoVisita, c.CodigoVisita, c.IdCabecera
$$;

-- Each rule with the participant's stored values (option and content) of its target question's control IdControl; visits as above.
CREATE OR REPLACE FUNCTION SPS_VALIDACION_FORMATO_DETALLE_VALOR(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, TipoError integer DEFAULT NULL,
    PTID varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, Control varchar, TipoError integer, ControlD varchar, IdFormatoD uuid, IdSeccionD uuid, IdPreguntaD uuid,
               Valor varchar, IdControl integer, GrupoVisita integer, NumeroVisita integer, IdCabecera integer, CodigoGrupoVisita integer,
               CodigoVisita integer, IdValor varchar, Comentario varchar)
LANGUAGE sql AS $$
    SELECT v.IdFormato, v.Control, v.TipoError, v.ControlD, v.IdFormatoD, v.IdSeccionD, v.IdPreguntaD, v.Valor, v.IdControl, v.GrupoVisita,
           v.NumeroVisita, c.IdCabecera, c.CodigoGrupoVisita, c.CodigoVisita, d.IdValor, d.Comentario
    FROM ValidacionFormatoDetalleValor v
    LEFT JOIN (Cabecera c JOIN DetalleValor d ON d.IdCabecera = c.IdCabecera)
      ON c.Codigo = $4 AND c.CodigoProyecto = $5 AND d.IdFormato = COALESCE(v.IdFormatoD, v.IdFormato)
     AND d.IdSeccion = v.IdSeccionD AND d.IdPregunta = v.IdPreguntaD AND d.IdControl = v.IdControl
     AND (v.GrupoVisita IS NULL OR (c.CodigoGrupoVisita = v.GrupoVisita AND c.CodigoVisita = v.NumeroVisita))
    WHERE v.IdFormato = $1 AND v.Control = $2 AND v.TipoError = $3
    ORDER BY v.ControlD, v.Valor, v.IdControl, c.CodigoGrupoVisita, c.CodigoVisita, c.IdCabecera
$$;

-- The rules of both kinds (answer, answer value) of the control and TipoError that compare with ControlDestino; Valor and IdControl NULL for answer rules.
CREATE OR REPLACE FUNCTION SPS_VALIDACION_DETALLE(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, Tipo integer DEFAULT NULL,
    ControlDestino varchar DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, Control varchar, TipoError integer, ControlD varchar, IdFormatoD uuid, IdSeccionD uuid, IdPreguntaD uuid,
               Valor varchar, IdControl integer, GrupoVisita integer, NumeroVisita integer) LANGUAGE sql AS $$
    SELECT v.IdFormato, v.Control, v.TipoError, v.ControlD, v.IdFormatoD, v.IdSeccionD, v.IdPreguntaD, NULL::varchar, NULL::integer,
           v.GrupoVisita, v.NumeroVisita
    FROM ValidacionFormatoDetalle v WHERE v.IdFormato = $1 AND v.Control = $2 AND v.TipoError = $3 AND v.ControlD = $4
    UNION ALL
    SELECT w.IdFormato, w.Control, w.TipoError, w.ControlD, w.IdFormatoD, w.IdSeccionD, w.IdPreguntaD, w.Valor, w.IdControl,
           w.GrupoVisita, w.NumeroVisita
    FROM ValidacionFormatoDetalleValor w WHERE w.IdFormato = $1 AND w.Control = $2 AND w.TipoError = $3 AND w.ControlD = $4
    ORDER BY 8 NULLS FIRST, 9
$$;

-- Deletes the rules of both kinds (answer, answer value) of the control and TipoError; returns the rows of both.
CREATE OR REPLACE FUNCTION SPD_VALIDACION_DETALLE(IdFormato uuid DEFAULT NULL, Control varchar DEFAULT NULL, Tipo integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH a AS (DELETE FROM ValidacionFormatoDetalle v WHERE v.IdFormato = $1 AND v.Control = $2 AND v.TipoError = $3 RETURNING 1),
         b AS (DELETE FROM ValidacionFormatoDetalleValor v WHERE v.IdFormato = $1 AND v.Control = $2 AND v.TipoError = $3 RETURNING 1)
    SELECT ((SELECT count(*) FROM a) + (SELECT count(*) FROM b))::integer
$$;

-- The section's questions, each with the answer rules that compare with it (one row with NULL rule columns when none).
CREATE OR REPLACE FUNCTION SPS_DETALLE_VALIDACION_FORMATO(IdFormato uuid DEFAULT NULL, IdSeccion uuid DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Numero integer, Nemotecnico varchar, Glosa varchar, OpcRpta varchar,
               IdFormatoRegla uuid, Control varchar, TipoError integer, ControlD varchar, GrupoVisita integer, NumeroVisita integer)
LANGUAGE sql AS $$
    SELECT p.IdFormato, p.IdSeccion, p.IdPregunta, p.Numero, p.Nemotecnico, p.Glosa, p.OpcRpta,
           v.IdFormato, v.Control, v.TipoError, v.ControlD, v.GrupoVisita, v.NumeroVisita
    FROM Pregunta p
    LEFT JOIN ValidacionFormatoDetalle v ON COALESCE(v.IdFormatoD, v.IdFormato) = p.IdFormato AND v.IdSeccionD = p.IdSeccion AND v.IdPreguntaD = p.IdPregunta
    WHERE p.IdFormato = $1 AND p.IdSeccion = $2
    ORDER BY p.Orden, p.Numero, p.IdPregunta, v.Control, v.TipoError, v.ControlD
$$;

CREATE OR REPLACE FUNCTION SPS_SECCION_NUMERO_PREGUNTA(IdFormato uuid DEFAULT NULL, Numero integer DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, Descripcion varchar, IdPregunta uuid, Numero integer, Nemotecnico varchar) LANGUAGE sql AS $$
    SELECT p.IdFormato, p.IdSeccion, s.Descripcion, p.IdPregunta, p.Numero, p.Nemotecnico
    FROM Pregunta p JOIN Seccion s ON s.IdFormato = p.IdFormato AND s.IdSeccion = p.IdSeccion
    WHERE p.IdFormato = $1 AND p.Numero = $2
$$;

-- QA messages: the rules with TipoError 1 of the header's form whose Control is the question's Nemotecnico, with the header's answer.
CREATE OR REPLACE FUNCTION SPS_DETALLE_QA(IdCabecera integer DEFAULT NULL, IdFormato uuid DEFAULT NULL, IdSeccion uuid DEFAULT NULL, IdPregunta uuid DEFAULT NULL)
RETURNS TABLE (IdCabecera integer, IdPregunta uuid, Control varchar, TipoError integer, TipoValidacion integer, Expresion varchar, Mensaje varchar,
               Valor varchar) LANGUAGE sql AS $$
    SELECT c.IdCabecera, p.IdPregunta, v.Control, v.TipoError, v.TipoValidacion, v.Expresion, v.Mensaje, d.Valor
    FROM Cabecera c
    JOIN Pregunta p ON p.IdFormato = c.IdFormato AND p.IdSeccion = $3 AND p.IdPregunta = $4
    JOIN ValidacionFormato v ON v.IdFormato = c.IdFormato AND v.Control = p.Nemotecnico AND v.TipoError = 1 AND COALESCE(v.Estado, 1) = 1
    LEFT JOIN Detalle d ON d.IdCabecera = c.IdCabecera AND d.IdFormato = p.IdFormato AND d.IdSeccion = p.IdSeccion AND d.IdPregunta = p.IdPregunta
    WHERE c.IdCabecera = $1 AND c.IdFormato = $2
    ORDER BY v.Control
$$;

-- QC (error) messages: as SPS_DETALLE_QA, with TipoError 2.
CREATE OR REPLACE FUNCTION SPS_DETALLE_ERROR(IdCabecera integer DEFAULT NULL, IdFormato uuid DEFAULT NULL, IdSeccion uuid DEFAULT NULL, IdPregunta uuid DEFAULT NULL)
RETURNS TABLE (IdCabecera integer, IdPregunta uuid, Control varchar, TipoError integer, TipoValidacion integer, Expresion varchar, Mensaje varchar,
               Valor varchar) LANGUAGE sql AS $$
    SELECT c.IdCabecera, p.IdPregunta, v.Control, v.TipoError, v.TipoValidacion, v.Expresion, v.Mensaje, d.Valor
    FROM Cabecera c
    JOIN Pregunta p ON p.IdFormato = c.IdFormato AND p.IdSeccion = $3 AND p.IdPregunta = $4
    JOIN ValidacionFormato v ON v.IdFormato = c.IdFormato AND v.Control = p.Nemotecnico AND v.TipoError = 2 AND COALESCE(v.Estado, 1) = 1
    LEFT JOIN Detalle d ON d.IdCabecera = c.IdCabecera AND d.IdFormato = p.IdFormato AND d.IdSeccion = p.IdSeccion AND d.IdPregunta = p.IdPregunta
    WHERE c.IdCabecera = $1 AND c.IdFormato = $2
    ORDER BY v.Control
$$;

CREATE OR REPLACE FUNCTION SPS_ACCIONRESPUESTA()
RETURNS TABLE (IdAccion varchar, Descripcion varchar) LANGUAGE sql AS $$
    SELECT a.IdAccion, a.Descripcion FROM Accion a WHERE COALESCE(a.Estado, 1) = 1 ORDER BY a.IdAccion
$$;

-- With no language given, the active items in Spanish ('es'), the system's first language.
CREATE OR REPLACE FUNCTION SPS_PARAMETROS(codigo integer)
RETURNS TABLE (IdCombo integer, IdIdioma varchar, CodigoParametro varchar, Descripcion varchar) LANGUAGE sql AS $$
    SELECT p.IdCombo, p.IdIdioma, p.CodigoParametro, p.Descripcion FROM Parametro p
    WHERE p.IdCombo = $1 AND p.IdIdioma = 'es' AND COALESCE(p.Estado, 1) = 1
    ORDER BY p.CodigoParametro
$$;

CREATE OR REPLACE FUNCTION SPS_PARAMETROS_IDIOMA(codigo integer DEFAULT NULL, IdIdioma varchar DEFAULT NULL)
RETURNS TABLE (IdCombo integer, IdIdioma varchar, CodigoParametro varchar, Descripcion varchar) LANGUAGE sql AS $$
    SELECT p.IdCombo, p.IdIdioma, p.CodigoParametro, p.Descripcion FROM Parametro p
    WHERE p.IdCombo = $1 AND p.IdIdioma = $2 AND COALESCE(p.Estado, 1) = 1
    ORDER BY p.CodigoParametro
$$;

CREATE OR REPLACE FUNCTION SPS_DEPARTAMENTOS()
RETURNS TABLE (CodigoDepartamento varchar, Descripcion varchar) LANGUAGE sql AS $$
    SELECT d.CodigoDepartamento, d.Descripcion FROM Departamento d ORDER BY d.Descripcion
$$;

CREATE OR REPLACE FUNCTION SPS_DISTRITO(CodProv varchar DEFAULT NULL)
RETURNS TABLE (CodigoDistrito varchar, CodigoProvincia varchar, Descripcion varchar) LANGUAGE sql AS $$
    SELECT d.CodigoDistrito, d.CodigoProvincia, d.Descripcion FROM Distrito d WHERE d.CodigoProvincia = $1 ORDER BY d.Descripcion
$$;

-- Lima without Callao: the districts of the province of Lima (1501), Callao being its own department.
CREATE OR REPLACE FUNCTION SPS_DISTRITO_LIMA_EXC_CALLAO()
RETURNS TABLE (CodigoDistrito varchar, CodigoProvincia varchar, Descripcion varchar) LANGUAGE sql AS $$
    SELECT d.CodigoDistrito, d.CodigoProvincia, d.Descripcion FROM Distrito d WHERE d.CodigoProvincia = '1501' ORDER BY d.Descripcion
$$;
