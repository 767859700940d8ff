CREATE OR REPLACE FUNCTION SPI_FORMATO(Nemotecnico varchar, Titulo varchar DEFAULT NULL, Descripcion text DEFAULT NULL,
    Instrucciones text DEFAULT NULL, TextoFinal text DEFAULT NULL, IdTipoDeFormato varchar DEFAULT NULL,
    IdIdioma varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL, Sexo integer DEFAULT NULL,
    CodigoUsuario varchar DEFAULT NULL, Version varchar DEFAULT NULL) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (INSERT INTO Formato (Nemotecnico, Titulo, Descripcion, Instrucciones, TextoFinal, IdTipoDeFormato,
      IdIdioma, CodigoProyecto, Sexo, Version, UsuarioCreacion)
    VALUES ($1, $2, $3, $4, $5, rtrim($6), rtrim($7), $8, $9, $11, $10) RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_FORMATO(IdFormato uuid, Nemotecnico varchar DEFAULT NULL, Titulo varchar DEFAULT NULL,
    Descripcion text DEFAULT NULL, Instrucciones text DEFAULT NULL, TextoFinal text DEFAULT NULL,
    IdTipoDeFormato varchar DEFAULT NULL, IdIdioma varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL,
    Sexo integer DEFAULT NULL, CodigoUsuario varchar DEFAULT NULL, Version varchar DEFAULT NULL,
    Estado integer DEFAULT 1, Test integer DEFAULT 0) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (UPDATE Formato f SET Nemotecnico = $2, Titulo = $3, Descripcion = $4, Instrucciones = $5,
      TextoFinal = $6, IdTipoDeFormato = rtrim($7), IdIdioma = rtrim($8), CodigoProyecto = $9, Sexo = $10,
      UsuarioModificacion = $11, Version = $12, Estado = $13, Test = $14, FechaModificacion = now()
    WHERE f.IdFormato = $1 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_FORMATO_UNICO(IdFormato uuid)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Descripcion text, Instrucciones text,
    TextoFinal text, IdTipoDeFormato varchar, IdIdioma varchar, CodigoProyecto integer, Sexo integer,
    Version varchar, Estado integer, Test integer, UsuarioCreacion varchar, FechaCreacion timestamp,
    UsuarioModificacion varchar, FechaModificacion timestamp) LANGUAGE sql AS $$
  SELECT f.IdFormato, f.Nemotecnico, f.Titulo, f.Descripcion, f.Instrucciones, f.TextoFinal, f.IdTipoDeFormato,
         f.IdIdioma, f.CodigoProyecto, f.Sexo, f.Version, f.Estado, f.Test, f.UsuarioCreacion, f.FechaCreacion,
         f.UsuarioModificacion, f.FechaModificacion
  FROM Formato f WHERE f.IdFormato = $1
$$;

-- GetFormatos: every form of the project, whatever its state.
CREATE OR REPLACE FUNCTION SPS_FORMATO_PROYECTO(CodigoProyecto integer)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Descripcion text, IdTipoDeFormato varchar,
    TipoFormato varchar, IdIdioma varchar, CodigoProyecto integer, Sexo integer, Version varchar,
    Estado integer, Test integer, FechaCreacion timestamp) LANGUAGE sql AS $$
  SELECT f.IdFormato, f.Nemotecnico, f.Titulo, f.Descripcion, f.IdTipoDeFormato, t.Descripcion, f.IdIdioma,
         f.CodigoProyecto, f.Sexo, f.Version, f.Estado, f.Test, f.FechaCreacion
  FROM Formato f LEFT JOIN TipoFormato t ON t.IdTipoDeFormato = f.IdTipoDeFormato
  WHERE f.CodigoProyecto = $1 ORDER BY f.Nemotecnico, f.FechaCreacion
$$;

-- GetFormatos2: only the project's active forms (Estado = 1).
CREATE OR REPLACE FUNCTION SPS_FORMATO_PROYECTO2(CodigoProyecto integer)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Descripcion text, IdTipoDeFormato varchar,
    TipoFormato varchar, IdIdioma varchar, CodigoProyecto integer, Sexo integer, Version varchar,
    Estado integer, Test integer, FechaCreacion timestamp) LANGUAGE sql AS $$
  SELECT * FROM SPS_FORMATO_PROYECTO($1) p WHERE p.Estado = 1
$$;

-- Resultado 1: the form and all that hangs from it were deleted; 0: kept (it has records, or it is not there).
CREATE OR REPLACE FUNCTION SPD_ELIMINAR_FORMATO(pIdFormato uuid)
RETURNS TABLE (Resultado integer, Registros integer, Mensaje varchar) LANGUAGE plpgsql AS $$
DECLARE n integer; d integer := 0;
BEGIN
  SELECT count(*) INTO n FROM Cabecera c WHERE c.IdFormato = pIdFormato;
  IF n = 0 THEN
    DELETE FROM Formato f WHERE f.IdFormato = pIdFormato;
    GET DIAGNOSTICS d = ROW_COUNT;
  END IF;
  RETURN QUERY SELECT d, n, (CASE WHEN d = 1 THEN 'Formato eliminado'
    WHEN n > 0 THEN 'El formato tiene registros y no se puede eliminar' ELSE 'El formato no existe' END)::varchar;
END $$;

CREATE OR REPLACE FUNCTION SPS_LISTAR_TIPO_FORMATO()
RETURNS TABLE (IdTipoDeFormato varchar, Descripcion varchar) LANGUAGE sql AS $$
  SELECT t.IdTipoDeFormato, t.Descripcion FROM TipoFormato t WHERE t.Estado = 1 ORDER BY t.IdTipoDeFormato
$$;

CREATE OR REPLACE FUNCTION SPS_LISTAR_IDIOMA()
RETURNS TABLE (IdIdioma varchar, Descripcion varchar) LANGUAGE sql AS $$
  SELECT i.IdIdioma, i.Descripcion FROM Idioma i WHERE i.Estado = 1 ORDER BY i.IdIdioma
$$;

-- usu is the user's CodigoUsuario; a form in test has Test = 1.
CREATE OR REPLACE FUNCTION SPS_FORMULARIOS_TEST1(usu varchar DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Version varchar, CodigoProyecto integer,
    DescripcionCorta varchar) LANGUAGE sql AS $$
  SELECT f.IdFormato, f.Nemotecnico, f.Titulo, f.Version, f.CodigoProyecto, p.DescripcionCorta
  FROM Formato f JOIN Proyecto p ON p.CodigoProyecto = f.CodigoProyecto
  JOIN UsuarioProyecto up ON up.CodigoProyecto = f.CodigoProyecto
  WHERE up.CodigoUsuario::text = $1 AND f.Test = 1 ORDER BY p.DescripcionCorta, f.Nemotecnico
$$;

CREATE OR REPLACE FUNCTION SPI_SECCION(IdFormato uuid, Descripcion varchar DEFAULT NULL, Comentario text DEFAULT NULL,
    Orden integer DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
  WITH x AS (INSERT INTO Seccion (IdFormato, Descripcion, Comentario, Orden) VALUES ($1, $2, $3, $4) RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_SECCION(IdFormato uuid, IdSeccion uuid, Descripcion varchar DEFAULT NULL,
    Comentario text DEFAULT NULL, Orden integer DEFAULT NULL) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (UPDATE Seccion s SET Descripcion = $3, Comentario = $4, Orden = $5
    WHERE s.IdFormato = $1 AND s.IdSeccion = $2 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_SECCION(IdFormato uuid, IdSeccion uuid) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (DELETE FROM Seccion s WHERE s.IdFormato = $1 AND s.IdSeccion = $2 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_SECCION_FORMATO(IdFormato uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, Descripcion varchar, Comentario text, Orden integer, Estado integer)
LANGUAGE sql AS $$
  SELECT s.IdFormato, s.IdSeccion, s.Descripcion, s.Comentario, s.Orden, s.Estado
  FROM Seccion s WHERE s.IdFormato = $1 ORDER BY s.Orden, s.FechaCreacion
$$;

CREATE OR REPLACE FUNCTION SPS_SECCION(IdFormato uuid, IdSeccion uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, Descripcion varchar, Comentario text, Orden integer, Estado integer)
LANGUAGE sql AS $$
  SELECT s.IdFormato, s.IdSeccion, s.Descripcion, s.Comentario, s.Orden, s.Estado
  FROM Seccion s WHERE s.IdFormato = $1 AND s.IdSeccion = $2
$$;

-- The copy goes last in the target form, with its questions (numbered after the target's) and their labels and options.
CREATE OR REPLACE FUNCTION SPI_COPIA_SECCION(IdSeccion uuid, IdFormatoOrigen uuid, IdFormatoDestino uuid)
RETURNS integer LANGUAGE sql AS $$
  WITH s AS (INSERT INTO Seccion (IdFormato, Descripcion, Comentario, Orden, Estado)
      SELECT $3, o.Descripcion, o.Comentario,
             (SELECT coalesce(max(d.Orden), 0) + 1 FROM Seccion d WHERE d.IdFormato = $3), o.Estado
      FROM Seccion o WHERE o.IdFormato = $2 AND o.IdSeccion = $1 RETURNING IdSeccion),
  m AS (SELECT p.*, gen_random_uuid() AS Nueva, row_number() OVER (ORDER BY p.Orden, p.Numero, p.FechaCreacion) AS rn
      FROM Pregunta p WHERE p.IdFormato = $2 AND p.IdSeccion = $1),
  q AS (INSERT INTO Pregunta (IdPregunta, IdFormato, IdSeccion, Orden, Numero, Nemotecnico, Glosa, Instrucciones,
        Obligatorio, OpcRpta, NumCol, Longitud, Decimales, RutaImagen, Condicional, Personalizado, Minimo, Maximo,
        Steps, Escala, IdCombo, Estado, UsuarioCreacion)
      SELECT m.Nueva, $3, s.IdSeccion, m.Orden,
             (SELECT coalesce(max(d.Numero), 0) FROM Pregunta d WHERE d.IdFormato = $3) + m.rn,
             m.Nemotecnico, m.Glosa, m.Instrucciones, m.Obligatorio, m.OpcRpta, m.NumCol, m.Longitud, m.Decimales,
             m.RutaImagen, m.Condicional, m.Personalizado, m.Minimo, m.Maximo, m.Steps, m.Escala, m.IdCombo,
             m.Estado, m.UsuarioCreacion
      FROM m CROSS JOIN s RETURNING 1),
  e AS (SELECT et.*, gen_random_uuid() AS NuevaEt, m.Nueva FROM Etiqueta et JOIN m ON et.IdPregunta = m.IdPregunta
      WHERE EXISTS (SELECT 1 FROM s)),
  ei AS (INSERT INTO Etiqueta (IdEtiqueta, IdPregunta, IdNemotecnico, Descripcion, Estado, UsuarioCreacion)
      SELECT e.NuevaEt, e.Nueva, e.IdNemotecnico, e.Descripcion, e.Estado, e.UsuarioCreacion FROM e RETURNING 1),
  oi AS (INSERT INTO EtiquetaOpcion (IdEtiqueta, IdValor, Glosa, Orden, Estado)
      SELECT e.NuevaEt, o.IdValor, o.Glosa, o.Orden, o.Estado FROM EtiquetaOpcion o JOIN e ON o.IdEtiqueta = e.IdEtiqueta
      RETURNING 1),
  ci AS (INSERT INTO EtiquetaOpcionControl (IdEtiqueta, IdValor, IdControl, Orden, IdAccion, Longitud, Decimales, IdCombo,
        Script, Label, Obligatorio)
      SELECT e.NuevaEt, c.IdValor, c.IdControl, c.Orden, c.IdAccion, c.Longitud, c.Decimales, c.IdCombo, c.Script, c.Label,
             c.Obligatorio FROM EtiquetaOpcionControl c JOIN e ON c.IdEtiqueta = e.IdEtiqueta
      RETURNING 1)
  SELECT ((SELECT count(*) FROM s) + (SELECT count(*) FROM q) + (SELECT count(*) FROM ei)
        + (SELECT count(*) FROM oi) + (SELECT count(*) FROM ci))::integer
$$;

-- An empty Guid target section or question is stored as none (NULL).
CREATE OR REPLACE FUNCTION SPI_DETALLE_ACCION(IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdValor varchar,
    IdSeccionD uuid, IdPreguntaD uuid, Finalizar integer) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (INSERT INTO DetalleAccion (IdFormato, IdSeccion, IdPregunta, IdValor, IdSeccionD, IdPreguntaD, Finalizar)
    VALUES ($1, $2, $3, $4, NULLIF($5, '00000000-0000-0000-0000-000000000000'),
            NULLIF($6, '00000000-0000-0000-0000-000000000000'), $7) RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_DETALLE_ACCION(IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdValor varchar)
RETURNS integer LANGUAGE sql AS $$
  WITH x AS (DELETE FROM DetalleAccion a WHERE a.IdFormato = $1 AND a.IdSeccion = $2 AND a.IdPregunta = $3
    AND a.IdValor = $4 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_DETALLE_ACCION(IdFormato uuid, IdSeccion uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Nemotecnico varchar, IdValor varchar,
    IdSeccionD uuid, SeccionDestino varchar, IdPreguntaD uuid, NemotecnicoDestino varchar, Finalizar integer)
LANGUAGE sql AS $$
  SELECT a.IdFormato, a.IdSeccion, a.IdPregunta, p.Nemotecnico, a.IdValor, a.IdSeccionD, sd.Descripcion,
         a.IdPreguntaD, pd.Nemotecnico, a.Finalizar
  FROM DetalleAccion a JOIN Pregunta p ON p.IdPregunta = a.IdPregunta
  LEFT JOIN Seccion sd ON sd.IdFormato = a.IdFormato AND sd.IdSeccion = a.IdSeccionD
  LEFT JOIN Pregunta pd ON pd.IdPregunta = a.IdPreguntaD
  WHERE a.IdFormato = $1 AND a.IdSeccion = $2 ORDER BY p.Orden, p.Nemotecnico, a.IdValor
$$;

CREATE OR REPLACE FUNCTION SPS_DETALLE_ACCION_VALOR(IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdValor varchar)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Nemotecnico varchar, IdValor varchar,
    IdSeccionD uuid, SeccionDestino varchar, IdPreguntaD uuid, NemotecnicoDestino varchar, Finalizar integer)
LANGUAGE sql AS $$
  SELECT d.* FROM SPS_DETALLE_ACCION($1, $2) d WHERE d.IdPregunta = $3 AND d.IdValor = $4
$$;

CREATE OR REPLACE FUNCTION SPI_SALTO_CONDICIONAL(IdFormato uuid, IdSeccion uuid, IdPregunta uuid,
    Expresion varchar DEFAULT NULL, IdPreguntaDestino text DEFAULT NULL, Finalizar integer DEFAULT 0)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdOrden integer, Expresion varchar,
    IdPreguntaDestino uuid, Finalizar integer) LANGUAGE sql AS $$
  INSERT INTO SaltoCondicional AS t (IdFormato, IdSeccion, IdPregunta, IdOrden, Expresion, IdPreguntaDestino, Finalizar)
  SELECT $1, $2, $3, coalesce((SELECT max(s.IdOrden) FROM SaltoCondicional s
           WHERE s.IdFormato = $1 AND s.IdSeccion = $2 AND s.IdPregunta = $3), 0) + 1,
         $4, NULLIF($5, '')::uuid, coalesce($6, 0)
  RETURNING t.IdFormato, t.IdSeccion, t.IdPregunta, t.IdOrden, t.Expresion, t.IdPreguntaDestino, t.Finalizar
$$;

CREATE OR REPLACE FUNCTION SPU_SALTO_CONDICIONAL(IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdOrden integer,
    Expresion varchar DEFAULT NULL, IdPreguntaDestino text DEFAULT NULL, Finalizar integer DEFAULT 0) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (UPDATE SaltoCondicional s SET Expresion = $5, IdPreguntaDestino = NULLIF($6, '')::uuid, Finalizar = coalesce($7, 0)
    WHERE s.IdFormato = $1 AND s.IdSeccion = $2 AND s.IdPregunta = $3 AND s.IdOrden = $4 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_SALTO_CONDICIONAL(IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdOrden integer)
RETURNS integer LANGUAGE sql AS $$
  WITH x AS (DELETE FROM SaltoCondicional s
    WHERE s.IdFormato = $1 AND s.IdSeccion = $2 AND s.IdPregunta = $3 AND s.IdOrden = $4 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_LISTA_SALTO_CONDICIONAL(IdFormato uuid, IdSeccion uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Nemotecnico varchar, IdOrden integer,
    Expresion varchar, IdPreguntaDestino uuid, NemotecnicoDestino varchar, Finalizar integer) LANGUAGE sql AS $$
  SELECT s.IdFormato, s.IdSeccion, s.IdPregunta, p.Nemotecnico, s.IdOrden, s.Expresion, s.IdPreguntaDestino,
         pd.Nemotecnico, s.Finalizar
  FROM SaltoCondicional s JOIN Pregunta p ON p.IdPregunta = s.IdPregunta
  LEFT JOIN Pregunta pd ON pd.IdPregunta = s.IdPreguntaDestino
  WHERE s.IdFormato = $1 AND s.IdSeccion = $2 ORDER BY p.Orden, p.Nemotecnico, s.IdOrden
$$;

CREATE OR REPLACE FUNCTION SPS_SALTO_CONDICIONAL(IdFormato uuid, IdSeccion uuid, IdPregunta uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Nemotecnico varchar, IdOrden integer,
    Expresion varchar, IdPreguntaDestino uuid, NemotecnicoDestino varchar, Finalizar integer) LANGUAGE sql AS $$
  SELECT l.* FROM SPS_LISTA_SALTO_CONDICIONAL($1, $2) l WHERE l.IdPregunta = $3
$$;

-- An expression of a section reads that section's questions, by their Nemotecnico.
CREATE OR REPLACE FUNCTION SPS_VARIABLES_TEXTO(IdFormato uuid, IdSeccion uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Nemotecnico varchar, Glosa varchar,
    OpcRpta varchar, Orden integer) LANGUAGE sql AS $$
  SELECT p.IdFormato, p.IdSeccion, p.IdPregunta, p.Nemotecnico, p.Glosa, p.OpcRpta, p.Orden
  FROM Pregunta p WHERE p.IdFormato = $1 AND p.IdSeccion = $2 ORDER BY p.Orden, p.Numero, p.Nemotecnico
$$;

CREATE OR REPLACE FUNCTION SPI_SALTO_CONDICIONAL_PREGUNTA(IdFormato uuid, IdSeccion uuid, IdPregunta uuid,
    IdOrden integer, IdPreguntaCondicional uuid, IdNemotecnico varchar DEFAULT NULL, Proyecto integer DEFAULT NULL,
    GrupoEtapaOrigen integer DEFAULT NULL, EtapaOrigen integer DEFAULT NULL, IdFormatoOrigen uuid DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
  WITH x AS (INSERT INTO SaltoCondicionalPregunta (IdFormato, IdSeccion, IdPregunta, IdOrden, IdPreguntaCondicional,
      IdNemotecnico, Proyecto, GrupoEtapaOrigen, EtapaOrigen, IdFormatoOrigen)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10) RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_SALTO_CONDICIONAL_PREGUNTA(IdFormato uuid, IdSeccion uuid, IdPregunta uuid,
    IdOrden integer) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (DELETE FROM SaltoCondicionalPregunta c
    WHERE c.IdFormato = $1 AND c.IdSeccion = $2 AND c.IdPregunta = $3 AND c.IdOrden = $4 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_LISTA_PREGUNTAS_SALTO_CONDICIONAL(IdFormato uuid, IdSeccion uuid, IdPregunta uuid,
    IdOrden integer)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdOrden integer, IdPreguntaCondicional uuid,
    IdNemotecnico varchar, Glosa varchar, Proyecto integer, GrupoEtapaOrigen integer, EtapaOrigen integer,
    IdFormatoOrigen uuid) LANGUAGE sql AS $$
  SELECT c.IdFormato, c.IdSeccion, c.IdPregunta, c.IdOrden, c.IdPreguntaCondicional, c.IdNemotecnico, p.Glosa,
         c.Proyecto, c.GrupoEtapaOrigen, c.EtapaOrigen, c.IdFormatoOrigen
  FROM SaltoCondicionalPregunta c LEFT JOIN Pregunta p ON p.IdPregunta = c.IdPreguntaCondicional
  WHERE c.IdFormato = $1 AND c.IdSeccion = $2 AND c.IdPregunta = $3 AND c.IdOrden = $4
  ORDER BY c.IdNemotecnico
$$;

-- A calculation is a conditional rule of the question that neither jumps to a question nor ends the form.
CREATE OR REPLACE FUNCTION SPS_CALCULO_RESPUESTA(IdFormato uuid, idSeccion uuid, idPregunta uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdOrden integer, Expresion varchar)
LANGUAGE sql AS $$
  SELECT s.IdFormato, s.IdSeccion, s.IdPregunta, s.IdOrden, s.Expresion FROM SaltoCondicional s
  WHERE s.IdFormato = $1 AND s.IdSeccion = $2 AND s.IdPregunta = $3
    AND s.IdPreguntaDestino IS NULL AND coalesce(s.Finalizar, 0) = 0
  ORDER BY s.IdOrden
$$;

CREATE OR REPLACE FUNCTION SPS_LISTA_PREGUNTAS_CALCULO(IdFormato uuid, idSeccion uuid, idPregunta uuid, IdOrden integer)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, IdOrden integer, IdPreguntaCalculo uuid,
    IdNemotecnico varchar, Glosa varchar) LANGUAGE sql AS $$
  SELECT c.IdFormato, c.IdSeccion, c.IdPregunta, c.IdOrden, c.IdPreguntaCondicional, c.IdNemotecnico, p.Glosa
  FROM SPS_CALCULO_RESPUESTA($1, $2, $3) r
  JOIN SaltoCondicionalPregunta c ON c.IdFormato = r.IdFormato AND c.IdSeccion = r.IdSeccion
   AND c.IdPregunta = r.IdPregunta AND c.IdOrden = r.IdOrden
  LEFT JOIN Pregunta p ON p.IdPregunta = c.IdPreguntaCondicional
  WHERE r.IdOrden = $4 ORDER BY c.IdNemotecnico
$$;

CREATE OR REPLACE FUNCTION SPS_LISTA_PREGUNTAS(IdFormato uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, Seccion varchar, IdPregunta uuid, Numero integer,
    Nemotecnico varchar, Glosa varchar, OpcRpta varchar, Orden integer) LANGUAGE sql AS $$
  SELECT p.IdFormato, p.IdSeccion, s.Descripcion, p.IdPregunta, p.Numero, p.Nemotecnico, p.Glosa, p.OpcRpta, p.Orden
  FROM Pregunta p JOIN Seccion s ON s.IdFormato = p.IdFormato AND s.IdSeccion = p.IdSeccion
  WHERE p.IdFormato = $1 ORDER BY s.Orden, p.Orden, p.Numero, p.Nemotecnico
$$;

-- The number is the question's Numero in its form.
CREATE OR REPLACE FUNCTION SPS_NRO_PREGUNTA_OTRO(IdPregunta uuid)
RETURNS TABLE (Numero integer) LANGUAGE sql AS $$
  SELECT p.Numero FROM Pregunta p WHERE p.IdPregunta = $1
$$;

-- A second text for the same visit and form replaces the first.
CREATE OR REPLACE FUNCTION SPI_TEXTO_ESTADO_CRF(CodigoProyecto integer, CodigoGrupoVisita integer,
    CodigoVisita integer, IdFormato uuid, Texto varchar DEFAULT NULL) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (INSERT INTO TextoEstadoCRF AS t (CodigoProyecto, CodigoGrupoVisita, CodigoVisita, IdFormato, Texto)
    VALUES ($1, $2, $3, $4, $5)
    ON CONFLICT (CodigoProyecto, CodigoGrupoVisita, CodigoVisita, IdFormato)
    DO UPDATE SET Texto = EXCLUDED.Texto, FechaCreacion = now() RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_TEXTO_ESTADO_CRF(CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer)
RETURNS TABLE (CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer, IdFormato uuid,
    Nemotecnico varchar, Titulo varchar, Texto varchar) LANGUAGE sql AS $$
  SELECT t.CodigoProyecto, t.CodigoGrupoVisita, t.CodigoVisita, t.IdFormato, f.Nemotecnico, f.Titulo, t.Texto
  FROM TextoEstadoCRF t JOIN Formato f ON f.IdFormato = t.IdFormato
  WHERE t.CodigoProyecto = $1 AND t.CodigoGrupoVisita = $2 AND t.CodigoVisita = $3 ORDER BY f.Nemotecnico
$$;

CREATE OR REPLACE FUNCTION SPI_RUTAFORMATO(CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer,
    CodigoLocal integer, CodigoTipoServicio integer, IdFormato uuid, CodigoUsuario varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
  WITH x AS (INSERT INTO RutaFormato (CodigoProyecto, CodigoGrupoVisita, CodigoVisita, CodigoLocal,
      CodigoTipoServicio, IdFormato, UsuarioCreacion) VALUES ($1, $2, $3, $4, $5, $6, $7) RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_RUTAFORMATO(CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer,
    CodigoLocal integer, CodigoTipoServicio integer, IdFormato uuid) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (DELETE FROM RutaFormato r WHERE r.CodigoProyecto = $1 AND r.CodigoGrupoVisita = $2
    AND r.CodigoVisita = $3 AND r.CodigoLocal = $4 AND r.CodigoTipoServicio = $5 AND r.IdFormato = $6 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_RUTAFORMATO(CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer,
    CodigoLocal integer, CodigoTipoServicio integer)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Version varchar, Estado integer) LANGUAGE sql AS $$
  SELECT f.IdFormato, f.Nemotecnico, f.Titulo, f.Version, f.Estado
  FROM RutaFormato r JOIN Formato f ON f.IdFormato = r.IdFormato
  WHERE r.CodigoProyecto = $1 AND r.CodigoGrupoVisita = $2 AND r.CodigoVisita = $3 AND r.CodigoLocal = $4
    AND r.CodigoTipoServicio = $5 ORDER BY f.Nemotecnico
$$;

CREATE OR REPLACE FUNCTION SPS_RUTAFORMATO_EXCEPT_FORMATO(CodigoProyecto integer, CodigoGrupoVisita integer,
    CodigoVisita integer, CodigoLocal integer, CodigoTipoServicio integer)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Version varchar, Estado integer) LANGUAGE sql AS $$
  SELECT f.IdFormato, f.Nemotecnico, f.Titulo, f.Version, f.Estado FROM Formato f
  WHERE f.CodigoProyecto = $1 AND NOT EXISTS (SELECT 1 FROM SPS_RUTAFORMATO($1, $2, $3, $4, $5) r
    WHERE r.IdFormato = f.IdFormato)
  ORDER BY f.Nemotecnico
$$;

-- A form with Sexo 0 or NULL fits either sex; the header is the participant's latest for that visit and form.
CREATE OR REPLACE FUNCTION SPS_FORMATO_X_PROYECTO_X_VISITA(CodigoLocal integer, CodigoProyecto integer, Sexo integer,
    HC varchar DEFAULT NULL, CodigoGrupoVisita integer DEFAULT NULL, CodigoVisita integer DEFAULT NULL,
    Usuario varchar DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Version varchar, Sexo integer,
    IdCabecera integer, FechaVisita timestamp, logStatus integer, Completo integer) LANGUAGE sql AS $$
  SELECT f.IdFormato, f.Nemotecnico, f.Titulo, f.Version, f.Sexo, c.IdCabecera, c.FechaVisita, c.logStatus, c.Completo
  FROM Formato f
  LEFT JOIN LATERAL (SELECT c.* FROM Cabecera c WHERE c.IdFormato = f.IdFormato AND c.Codigo = $4
      AND c.CodigoProyecto = $2 AND c.CodigoGrupoVisita = $5 AND c.CodigoVisita = $6
      ORDER BY c.IdCabecera DESC LIMIT 1) c ON true
  WHERE coalesce(f.Sexo, 0) IN (0, $3) AND EXISTS (SELECT 1 FROM RutaFormato r
      JOIN UsuarioServicio us ON us.CodigoTipoServicio = r.CodigoTipoServicio AND us.CodigoUsuario::text = $7
    WHERE r.IdFormato = f.IdFormato AND r.CodigoProyecto = $2 AND r.CodigoGrupoVisita = $5
      AND r.CodigoVisita = $6 AND r.CodigoLocal = $1)
  ORDER BY f.Nemotecnico
$$;

-- NumeroSecuencia is the participant code (Codigo); empty or NULL means every code; FechaH counts its whole day.
CREATE OR REPLACE FUNCTION SPS_CABECERA_SECUENCIA_SEARCH(IdFormatoNemo varchar, FechaD timestamp, FechaH timestamp,
    NumeroSecuencia varchar DEFAULT NULL)
RETURNS TABLE (IdCabecera integer, Codigo varchar, FechaVisita timestamp, CodigoGrupoVisita integer,
    CodigoVisita integer, Nombres varchar, IdFormato uuid, Nemotecnico varchar, CodigoLocal integer,
    CodigoProyecto integer, CodigoUsuario varchar, logStatus integer, Completo integer, EstadoExportacion integer)
LANGUAGE sql AS $$
  SELECT c.IdCabecera, c.Codigo, c.FechaVisita, c.CodigoGrupoVisita, c.CodigoVisita, c.Nombres, c.IdFormato,
         f.Nemotecnico, c.CodigoLocal, c.CodigoProyecto, c.CodigoUsuario, c.logStatus, c.Completo, c.EstadoExportacion
  FROM Cabecera c JOIN Formato f ON f.IdFormato = c.IdFormato
  WHERE f.Nemotecnico = $1 AND c.FechaVisita >= date_trunc('day', $2)
    AND c.FechaVisita < date_trunc('day', $3) + interval '1 day' AND coalesce($4, '') IN ('', c.Codigo)
  ORDER BY c.FechaVisita, c.IdCabecera
$$;

CREATE OR REPLACE FUNCTION SPS_FECHA_PRIMER_REG(IdFormatoNemo varchar)
RETURNS TABLE (FechaPrimerRegistro timestamp) LANGUAGE sql AS $$
  SELECT min(c.FechaVisita) FROM Cabecera c JOIN Formato f ON f.IdFormato = c.IdFormato WHERE f.Nemotecnico = $1
$$;

-- The delete is kept in CabeceraLog (Accion 'DELETE'); the count is of headers deleted.
CREATE OR REPLACE FUNCTION SPD_CABECERA(IdCabecera integer) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (DELETE FROM Cabecera c WHERE c.IdCabecera = $1 RETURNING c.*),
  l AS (INSERT INTO CabeceraLog (IdCabecera, Codigo, FechaVisita, CodigoGrupoVisita, CodigoVisita, IdFormato, CodigoLocal,
      CodigoProyecto, CodigoUsuario, logStatus, Completo, Accion)
    SELECT x.IdCabecera, x.Codigo, x.FechaVisita, x.CodigoGrupoVisita, x.CodigoVisita, x.IdFormato, x.CodigoLocal,
      x.CodigoProyecto, x.CodigoUsuario, x.logStatus, x.Completo, 'DELETE' FROM x)
  SELECT count(*)::integer FROM x
$$;

-- A PTID's delete: every header of @IdCabecera's participant (Codigo) at its site and project, each through SPD_CABECERA.
CREATE OR REPLACE FUNCTION SPD_CABECERA_PTID(IdCabecera integer) RETURNS integer LANGUAGE sql AS $$
  SELECT coalesce(sum(SPD_CABECERA(c.IdCabecera)), 0)::integer FROM Cabecera h JOIN Cabecera c ON c.IdCabecera = h.IdCabecera
    OR (c.Codigo, c.CodigoLocal, c.CodigoProyecto) = (h.Codigo, h.CodigoLocal, h.CodigoProyecto)
  WHERE h.IdCabecera = $1
$$;

-- Exporting marks the header as exported (EstadoExportacion = 1) with the time.
CREATE OR REPLACE FUNCTION SPU_ESTADO_EXPORTACION(IdCabecera integer) RETURNS integer LANGUAGE sql AS $$
  WITH x AS (UPDATE Cabecera c SET EstadoExportacion = 1, FechaExportacion = now() WHERE c.IdCabecera = $1 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;

-- One row per option of each answer label of the form's questions (a label without options gives one row).
CREATE OR REPLACE FUNCTION SPS_LABEL_TRANSVERSAL(IdFormato uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, IdPregunta uuid, Nemotecnico varchar, IdEtiqueta uuid,
    IdNemotecnico varchar, Descripcion varchar, IdValor varchar, Glosa varchar) LANGUAGE sql AS $$
  SELECT p.IdFormato, p.IdSeccion, p.IdPregunta, p.Nemotecnico, e.IdEtiqueta, e.IdNemotecnico, e.Descripcion,
         o.IdValor, o.Glosa
  FROM Pregunta p JOIN Seccion s ON s.IdFormato = p.IdFormato AND s.IdSeccion = p.IdSeccion
  JOIN Etiqueta e ON e.IdPregunta = p.IdPregunta
  LEFT JOIN EtiquetaOpcion o ON o.IdEtiqueta = e.IdEtiqueta
  WHERE p.IdFormato = $1 ORDER BY s.Orden, p.Orden, p.Nemotecnico, o.Orden, o.IdValor
$$;

-- Tipo is the form type code as a number ('03' = 3); each form of that type the participant has records on, with the latest.
CREATE OR REPLACE FUNCTION SPS_IDFORMATO_TRANSVERSAL(PTID varchar, Tipo integer)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, IdCabecera integer, FechaVisita timestamp)
LANGUAGE sql AS $$
  SELECT DISTINCT ON (f.IdFormato) f.IdFormato, f.Nemotecnico, f.Titulo, c.IdCabecera, c.FechaVisita
  FROM Cabecera c JOIN Formato f ON f.IdFormato = c.IdFormato
  WHERE c.Codigo = $1 AND f.IdTipoDeFormato = lpad($2::text, 2, '0')
  ORDER BY f.IdFormato, c.FechaVisita DESC NULLS LAST, c.IdCabecera DESC
$$;

CREATE OR REPLACE FUNCTION SPS_VALIDACION_FORMATO(IdFormato uuid, TipoError integer)
RETURNS TABLE (IdFormato uuid, Control varchar, TipoError integer, TipoValidacion integer, Expresion varchar,
    Mensaje varchar, Estado integer) LANGUAGE sql AS $$
  SELECT v.IdFormato, v.Control, v.TipoError, v.TipoValidacion, v.Expresion, v.Mensaje, v.Estado
  FROM ValidacionFormato v WHERE v.IdFormato = $1 AND v.TipoError = $2 ORDER BY v.Control
$$;

CREATE OR REPLACE FUNCTION SPD_VALIDACION_FORMATO(IdFormato uuid, Control varchar, Tipo integer)
RETURNS integer LANGUAGE sql AS $$
  WITH x AS (DELETE FROM ValidacionFormato v WHERE v.IdFormato = $1 AND v.Control = $2 AND v.TipoError = $3 RETURNING 1)
  SELECT count(*)::integer FROM x
$$;
