CREATE OR REPLACE FUNCTION SPS_REPORTE_LISTA_PREGUNTAS(IdFormato uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, Seccion varchar, IdPregunta uuid, Numero integer, Nemotecnico varchar, Glosa varchar, OpcRpta varchar)
LANGUAGE sql AS $$
    SELECT p.IdFormato, p.IdSeccion, s.Descripcion, p.IdPregunta, p.Numero, p.Nemotecnico, p.Glosa, p.OpcRpta
    FROM Pregunta p JOIN Seccion s ON s.IdFormato = p.IdFormato AND s.IdSeccion = p.IdSeccion
    WHERE p.IdFormato = $1 AND COALESCE(p.Estado, 1) = 1
    ORDER BY s.Orden, p.Orden, p.Numero, p.IdPregunta
$$;

-- Tipo 'CB' (a dropdown question): the active items of its combo in the form's language; any other Tipo: the options of its labels.
CREATE OR REPLACE FUNCTION SPS_REPORTE_LISTA_OPCIONES_PREGUNTA(IdFormato uuid, Idpregunta uuid, Tipo varchar DEFAULT NULL)
RETURNS TABLE (IdPregunta uuid, IdValor varchar, Glosa varchar, Orden integer) LANGUAGE sql AS $$
    SELECT p.IdPregunta, o.IdValor, o.Glosa, o.Orden
    FROM Pregunta p JOIN Etiqueta e ON e.IdPregunta = p.IdPregunta JOIN EtiquetaOpcion o ON o.IdEtiqueta = e.IdEtiqueta
    WHERE p.IdFormato = $1 AND p.IdPregunta = $2 AND COALESCE($3, '') <> 'CB'
    UNION ALL
    SELECT p.IdPregunta, m.CodigoParametro, m.Descripcion, NULL::integer
    FROM Pregunta p JOIN Formato f ON f.IdFormato = p.IdFormato JOIN Parametro m ON m.IdCombo = p.IdCombo AND m.IdIdioma = f.IdIdioma
    WHERE p.IdFormato = $1 AND p.IdPregunta = $2 AND $3 = 'CB' AND COALESCE(m.Estado, 1) = 1
    ORDER BY 4, 2
$$;

CREATE OR REPLACE FUNCTION SPS_REPORTE_LISTA_EXCLUYE_PREGUNTA(IdFormato uuid, Idpregunta uuid)
RETURNS TABLE (IdFormato uuid, IdSeccion uuid, Seccion varchar, IdPregunta uuid, Numero integer, Nemotecnico varchar, Glosa varchar, OpcRpta varchar)
LANGUAGE sql AS $$
    SELECT p.IdFormato, p.IdSeccion, s.Descripcion, p.IdPregunta, p.Numero, p.Nemotecnico, p.Glosa, p.OpcRpta
    FROM Pregunta p JOIN Seccion s ON s.IdFormato = p.IdFormato AND s.IdSeccion = p.IdSeccion
    WHERE p.IdFormato = $1 AND p.IdPregunta <> $2 AND COALESCE(p.Estado, 1) = 1
    ORDER BY s.Orden, p.Orden, p.Numero, p.IdPregunta
$$;

CREATE OR REPLACE FUNCTION SPS_REPORTE_DATOS_DETALLE(Idpregunta text)
RETURNS TABLE (IdCabecera integer, Codigo varchar, CodigoProyecto integer, CodigoLocal integer, CodigoGrupoVisita integer, CodigoVisita integer,
               FechaVisita timestamp, IdPregunta uuid, Valor varchar) LANGUAGE sql AS $$
    SELECT c.IdCabecera, c.Codigo, c.CodigoProyecto, c.CodigoLocal, c.CodigoGrupoVisita, c.CodigoVisita, c.FechaVisita, d.IdPregunta, d.Valor
    FROM Detalle d JOIN Cabecera c ON c.IdCabecera = d.IdCabecera
    WHERE d.IdPregunta = NULLIF($1, '')::uuid
    ORDER BY c.Codigo, c.FechaVisita, c.IdCabecera
$$;

CREATE OR REPLACE FUNCTION SPS_REPORTE_CROSSREF_PREGUNTA(IdFormato text, Idpregunta text, IdPreguntaCol text)
RETURNS TABLE (ValorFila varchar, ValorColumna varchar, Cantidad integer) LANGUAGE sql AS $$
    SELECT f.Valor, k.Valor, count(DISTINCT f.IdCabecera)::integer
    FROM Detalle f JOIN Detalle k ON k.IdCabecera = f.IdCabecera AND k.IdFormato = f.IdFormato
    WHERE f.IdFormato = NULLIF($1, '')::uuid AND f.IdPregunta = NULLIF($2, '')::uuid AND k.IdPregunta = NULLIF($3, '')::uuid
    GROUP BY f.Valor, k.Valor
    ORDER BY 1, 2
$$;

CREATE OR REPLACE FUNCTION SPS_REPORTE_FORMATO_TOTAL(IdFormato uuid)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Total integer, Completos integer, Participantes integer) LANGUAGE sql AS $$
    SELECT f.IdFormato, f.Nemotecnico, f.Titulo, count(c.IdCabecera)::integer, count(c.IdCabecera) FILTER (WHERE c.Completo = 1)::integer,
           count(DISTINCT c.Codigo)::integer
    FROM Formato f LEFT JOIN Cabecera c ON c.IdFormato = f.IdFormato
    WHERE f.IdFormato = $1
    GROUP BY f.IdFormato, f.Nemotecnico, f.Titulo
$$;

-- Demographic forms: the project's forms of type '02' (Demográfico) in the language, each with its headers and participants counted.
CREATE OR REPLACE FUNCTION SPS_REPORTE_FORMATOS_DEMOGRAFICO(CodigoProyecto integer, IdIdioma varchar DEFAULT NULL)
RETURNS TABLE (IdFormato uuid, Nemotecnico varchar, Titulo varchar, Version varchar, Total integer, Participantes integer) LANGUAGE sql AS $$
    SELECT f.IdFormato, f.Nemotecnico, f.Titulo, f.Version, count(c.IdCabecera)::integer, count(DISTINCT c.Codigo)::integer
    FROM Formato f LEFT JOIN Cabecera c ON c.IdFormato = f.IdFormato
    WHERE f.CodigoProyecto = $1 AND f.IdIdioma = $2 AND f.IdTipoDeFormato = '02' AND COALESCE(f.Estado, 1) = 1
    GROUP BY f.IdFormato, f.Nemotecnico, f.Titulo, f.Version
    ORDER BY f.Nemotecnico, f.Titulo
$$;
