CREATE OR REPLACE FUNCTION SPS_ORGANIZACION()
RETURNS TABLE (CodigoOrganizacion integer, DescripcionCorta varchar, DescripcionOrganizacion varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT o.CodigoOrganizacion, o.DescripcionCorta, o.DescripcionOrganizacion, o.Estado
    FROM Organizacion o ORDER BY o.CodigoOrganizacion
$$;

CREATE OR REPLACE FUNCTION SPS_TIPOSERVICIO(CodigoOrganizacion integer)
RETURNS TABLE (CodigoTipoServicio integer, CodigoOrganizacion integer, Descripcion varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT t.CodigoTipoServicio, t.CodigoOrganizacion, t.Descripcion, t.Estado
    FROM TipoServicio t WHERE t.CodigoOrganizacion = $1 ORDER BY t.CodigoTipoServicio
$$;

CREATE OR REPLACE FUNCTION SPI_PROYECTO(CodigoProyecto integer, DescripcionCorta varchar DEFAULT NULL, DescripcionProyecto varchar DEFAULT NULL,
                                        IdIdioma varchar DEFAULT NULL, CodigoUsuario varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        INSERT INTO Proyecto (CodigoProyecto, DescripcionCorta, DescripcionProyecto, IdIdioma, Estado, UsuarioCreacion)
        VALUES ($1, $2, $3, $4, 1, $5) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_PROYECTO(CodigoProyecto integer, DescripcionCorta varchar DEFAULT NULL, DescripcionProyecto varchar DEFAULT NULL,
                                        CodigoUsuario varchar DEFAULT NULL, Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE Proyecto p SET DescripcionCorta = $2, DescripcionProyecto = $3, UsuarioModificacion = $4, Estado = $5,
                              FechaModificacion = now()
        WHERE p.CodigoProyecto = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_PROYECTO_UNICO(CodigoProyecto integer)
RETURNS TABLE (CodigoProyecto integer, DescripcionCorta varchar, DescripcionProyecto varchar, IdIdioma varchar, Estado integer,
               UsuarioCreacion varchar, FechaCreacion timestamp, UsuarioModificacion varchar, FechaModificacion timestamp)
LANGUAGE sql AS $$
    SELECT p.CodigoProyecto, p.DescripcionCorta, p.DescripcionProyecto, p.IdIdioma, p.Estado,
           p.UsuarioCreacion, p.FechaCreacion, p.UsuarioModificacion, p.FechaModificacion
    FROM Proyecto p WHERE p.CodigoProyecto = $1
$$;

CREATE OR REPLACE FUNCTION SPS_PROYECTO_ORGANIZACION(CodigoOrganizacion integer)
RETURNS TABLE (CodigoProyecto integer, DescripcionCorta varchar, DescripcionProyecto varchar, IdIdioma varchar, Estado integer,
               CodigoOrganizacion integer)
LANGUAGE sql AS $$
    SELECT p.CodigoProyecto, p.DescripcionCorta, p.DescripcionProyecto, p.IdIdioma, p.Estado, po.CodigoOrganizacion
    FROM ProyectoOrganizacion po JOIN Proyecto p ON p.CodigoProyecto = po.CodigoProyecto
    WHERE po.CodigoOrganizacion = $1 ORDER BY p.CodigoProyecto
$$;

CREATE OR REPLACE FUNCTION SPS_LISTAR_PROYECTOS_ACTIVOS()
RETURNS TABLE (CodigoProyecto integer, DescripcionCorta varchar, DescripcionProyecto varchar, IdIdioma varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT p.CodigoProyecto, p.DescripcionCorta, p.DescripcionProyecto, p.IdIdioma, p.Estado
    FROM Proyecto p WHERE p.Estado = 1 ORDER BY p.CodigoProyecto
$$;

CREATE OR REPLACE FUNCTION SPI_GRUPO_VISITA(CodigoProyecto integer, CodigoGrupoVisita integer, DescripcionGrupoVisita varchar DEFAULT NULL,
                                            OrdenGrupoVisita integer DEFAULT NULL, UsuarioCreacion varchar DEFAULT NULL, Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        INSERT INTO GrupoVisita (CodigoProyecto, CodigoGrupoVisita, DescripcionGrupoVisita, OrdenGrupoVisita, UsuarioCreacion, Estado)
        VALUES ($1, $2, $3, $4, $5, $6) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_GRUPO_VISITA(CodigoProyecto integer, CodigoGrupoVisita integer, DescripcionGrupoVisita varchar DEFAULT NULL,
                                            OrdenGrupoVisita integer DEFAULT NULL, UsuarioCreacion varchar DEFAULT NULL, Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE GrupoVisita g SET DescripcionGrupoVisita = $3, OrdenGrupoVisita = $4, UsuarioModificacion = $5, Estado = $6,
                                 FechaModificacion = now()
        WHERE g.CodigoProyecto = $1 AND g.CodigoGrupoVisita = $2 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_GRUPO_VISITA(CodigoProyecto integer, CodigoGrupoVisita integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM GrupoVisita g WHERE g.CodigoProyecto = $1 AND g.CodigoGrupoVisita = $2 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_GRUPO_VISITA_PROYECTO(CodigoProyecto integer)
RETURNS TABLE (CodigoProyecto integer, CodigoGrupoVisita integer, DescripcionGrupoVisita varchar, OrdenGrupoVisita integer, Estado integer,
               UsuarioCreacion varchar, FechaCreacion timestamp)
LANGUAGE sql AS $$
    SELECT g.CodigoProyecto, g.CodigoGrupoVisita, g.DescripcionGrupoVisita, g.OrdenGrupoVisita, g.Estado, g.UsuarioCreacion, g.FechaCreacion
    FROM GrupoVisita g WHERE g.CodigoProyecto = $1 ORDER BY g.OrdenGrupoVisita, g.CodigoGrupoVisita
$$;

CREATE OR REPLACE FUNCTION SPI_VISITAS(CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer, DescripcionVisita varchar DEFAULT NULL,
                                       DescripcionCorta varchar DEFAULT NULL, OrdenVisita integer DEFAULT NULL, UsuarioCreacion varchar DEFAULT NULL,
                                       Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        INSERT INTO Visita (CodigoProyecto, CodigoGrupoVisita, CodigoVisita, DescripcionVisita, DescripcionCorta, OrdenVisita, UsuarioCreacion, Estado)
        VALUES ($1, $2, $3, $4, $5, $6, $7, $8) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_VISITAS(CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer, DescripcionVisita varchar DEFAULT NULL,
                                       DescripcionCorta varchar DEFAULT NULL, OrdenVisita integer DEFAULT NULL, UsuarioModificacion varchar DEFAULT NULL,
                                       Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE Visita v SET DescripcionVisita = $4, DescripcionCorta = $5, OrdenVisita = $6, UsuarioModificacion = $7, Estado = $8,
                            FechaModificacion = now()
        WHERE v.CodigoProyecto = $1 AND v.CodigoGrupoVisita = $2 AND v.CodigoVisita = $3 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_VISITAS(CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM Visita v WHERE v.CodigoProyecto = $1 AND v.CodigoGrupoVisita = $2 AND v.CodigoVisita = $3 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_VISITAS(CodigoProyecto integer, CodigoGrupoVisita integer)
RETURNS TABLE (CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer, DescripcionVisita varchar, DescripcionCorta varchar,
               OrdenVisita integer, Estado integer, UsuarioCreacion varchar, FechaCreacion timestamp)
LANGUAGE sql AS $$
    SELECT v.CodigoProyecto, v.CodigoGrupoVisita, v.CodigoVisita, v.DescripcionVisita, v.DescripcionCorta, v.OrdenVisita, v.Estado,
           v.UsuarioCreacion, v.FechaCreacion
    FROM Visita v WHERE v.CodigoProyecto = $1 AND v.CodigoGrupoVisita = $2 ORDER BY v.OrdenVisita, v.CodigoVisita
$$;

CREATE OR REPLACE FUNCTION SPI_CODIGO_IDEN(CodigoLocal integer, CodigoProyecto integer, Numero varchar)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO CodigoIden (CodigoLocal, CodigoProyecto, Numero) VALUES ($1, $2, $3) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_ELIMINAR_PTID(Numero varchar, CodigoLocal integer, CodigoProyecto integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM CodigoIden i WHERE i.Numero = $1 AND i.CodigoLocal = $2 AND i.CodigoProyecto = $3 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

-- Removes every code of that site and project that begins with Numero (all when empty) and that no header (Cabecera) uses.
CREATE OR REPLACE FUNCTION SPD_LIMPIAR_CODIGOS(CodigoLocal integer, CodigoProyecto integer, Numero varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        DELETE FROM CodigoIden i
        WHERE i.CodigoLocal = $1 AND i.CodigoProyecto = $2 AND left(i.Numero, length(coalesce($3, ''))) = coalesce($3, '')
          AND NOT EXISTS (SELECT 1 FROM Cabecera c WHERE c.Codigo = i.Numero AND c.CodigoLocal = i.CodigoLocal
                                                     AND c.CodigoProyecto = i.CodigoProyecto)
        RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_LISTAR_CODIGOS_LOCALPROYECTO(IdLocal integer, IdProyecto integer)
RETURNS TABLE (CodigoLocal integer, CodigoProyecto integer, Numero varchar, Estado integer, FechaCreacion timestamp)
LANGUAGE sql AS $$
    SELECT i.CodigoLocal, i.CodigoProyecto, i.Numero, i.Estado, i.FechaCreacion
    FROM CodigoIden i WHERE i.CodigoLocal = $1 AND i.CodigoProyecto = $2 ORDER BY i.Numero
$$;

-- A participant's district is their latest answer in the project whose value is a district code; dates (dd/mm/yyyy or ISO) bound their first header.
CREATE OR REPLACE FUNCTION SPS_GEO_PACIENTEMAPA(PTID varchar DEFAULT NULL, CodigoProyecto integer DEFAULT NULL, FECHA_GEOINI varchar DEFAULT NULL,
                                                FECHA_GEOFIN varchar DEFAULT NULL, DISTRITO varchar DEFAULT NULL)
RETURNS TABLE (Codigo varchar, CodigoDistrito varchar, Distrito varchar, Provincia varchar, Departamento varchar,
               FechaPrimerRegistro timestamp, Registros integer)
LANGUAGE sql SET datestyle = 'ISO, DMY' AS $$
    WITH p AS (SELECT c.Codigo, min(c.FechaVisita) AS f, count(*)::integer AS n FROM Cabecera c WHERE c.CodigoProyecto = $2 GROUP BY c.Codigo),
    d AS (SELECT DISTINCT ON (c.Codigo) c.Codigo, t.Valor FROM Cabecera c
          JOIN Detalle t ON t.IdCabecera = c.IdCabecera JOIN Distrito x ON x.CodigoDistrito = t.Valor
          WHERE c.CodigoProyecto = $2 ORDER BY c.Codigo, c.FechaVisita DESC NULLS LAST, c.IdCabecera DESC)
    SELECT p.Codigo, ds.CodigoDistrito, ds.Descripcion, pr.Descripcion, de.Descripcion, p.f, p.n
    FROM p JOIN d ON d.Codigo = p.Codigo JOIN Distrito ds ON ds.CodigoDistrito = d.Valor
    JOIN Provincia pr ON pr.CodigoProvincia = ds.CodigoProvincia JOIN Departamento de ON de.CodigoDepartamento = pr.CodigoDepartamento
    WHERE coalesce(NULLIF($1, ''), p.Codigo) = p.Codigo AND coalesce(NULLIF($5, ''), ds.CodigoDistrito) = ds.CodigoDistrito
      AND (NULLIF($3, '') IS NULL OR p.f >= $3::date) AND (NULLIF($4, '') IS NULL OR p.f < $4::date + 1)
    ORDER BY p.Codigo
$$;

CREATE OR REPLACE FUNCTION SPS_GEO_FECHA_PRIMER_REG(CodigoProyecto integer)
RETURNS TABLE (FechaPrimerRegistro timestamp, FechaUltimoRegistro timestamp)
LANGUAGE sql AS $$
    SELECT min(c.FechaVisita), max(c.FechaVisita) FROM Cabecera c WHERE c.CodigoProyecto = $1
$$;

CREATE OR REPLACE FUNCTION SPS_GEO_DISTRITO_PROY(CodigoProyecto integer)
RETURNS TABLE (CodigoDistrito varchar, Descripcion varchar, Participantes integer)
LANGUAGE sql AS $$
    SELECT m.CodigoDistrito, m.Distrito, count(*)::integer FROM SPS_GEO_PACIENTEMAPA(NULL, $1, NULL, NULL, NULL) m
    GROUP BY m.CodigoDistrito, m.Distrito ORDER BY m.Distrito
$$;

-- A visit's forms are those routed to it at the user's site for one of the user's services, of Sexo 0/NULL or @Sexo; Registrados: those @HC has headers for.
CREATE OR REPLACE FUNCTION SPS_VISITA_CANTIDAD_FORMATO(CodigoProyecto integer, CodigoGrupoVisita integer, Sexo integer DEFAULT 0,
                                                       HC varchar DEFAULT NULL, Usuario varchar DEFAULT NULL)
RETURNS TABLE (CodigoProyecto integer, CodigoGrupoVisita integer, CodigoVisita integer, DescripcionVisita varchar, DescripcionCorta varchar,
               OrdenVisita integer, Cantidad integer, Registrados integer)
LANGUAGE sql AS $$
    SELECT v.CodigoProyecto, v.CodigoGrupoVisita, v.CodigoVisita, v.DescripcionVisita, v.DescripcionCorta, v.OrdenVisita,
           count(f.IdFormato)::integer,
           count(f.IdFormato) FILTER (WHERE EXISTS (SELECT 1 FROM Cabecera c WHERE c.Codigo = $4 AND c.IdFormato = f.IdFormato
               AND c.CodigoProyecto = v.CodigoProyecto AND c.CodigoGrupoVisita = v.CodigoGrupoVisita AND c.CodigoVisita = v.CodigoVisita))::integer
    FROM Visita v
    LEFT JOIN LATERAL (SELECT DISTINCT r.IdFormato FROM RutaFormato r
                       JOIN Usuario u ON u.CodigoUsuario::text = $5 AND u.CodigoLocal = r.CodigoLocal
                       JOIN UsuarioServicio us ON us.CodigoUsuario = u.CodigoUsuario AND us.CodigoTipoServicio = r.CodigoTipoServicio
                       JOIN Formato fo ON fo.IdFormato = r.IdFormato AND coalesce(fo.Sexo, 0) IN (0, $3)
                       WHERE r.CodigoProyecto = v.CodigoProyecto AND r.CodigoGrupoVisita = v.CodigoGrupoVisita
                         AND r.CodigoVisita = v.CodigoVisita) f ON true
    WHERE v.CodigoProyecto = $1 AND v.CodigoGrupoVisita = $2
    GROUP BY v.CodigoProyecto, v.CodigoGrupoVisita, v.CodigoVisita, v.DescripcionVisita, v.DescripcionCorta, v.OrdenVisita
    ORDER BY v.OrdenVisita, v.CodigoVisita
$$;

CREATE OR REPLACE FUNCTION SPS_LISTAR_CABECERA_PTID(Numero varchar, CodigoLocal integer, CodigoProyecto integer)
RETURNS TABLE (IdCabecera integer, Codigo varchar, FechaVisita timestamp, CodigoGrupoVisita integer, DescripcionGrupoVisita varchar,
               CodigoVisita integer, DescripcionVisita varchar, IdFormato uuid, Nemotecnico varchar, Titulo varchar, Nombres varchar,
               CodigoLocal integer, CodigoProyecto integer, CodigoUsuario varchar, logStatus integer, Completo integer)
LANGUAGE sql AS $$
    SELECT c.IdCabecera, c.Codigo, c.FechaVisita, c.CodigoGrupoVisita, g.DescripcionGrupoVisita, c.CodigoVisita, v.DescripcionVisita,
           c.IdFormato, f.Nemotecnico, f.Titulo, c.Nombres, c.CodigoLocal, c.CodigoProyecto, c.CodigoUsuario, c.logStatus, c.Completo
    FROM Cabecera c
    LEFT JOIN GrupoVisita g ON g.CodigoProyecto = c.CodigoProyecto AND g.CodigoGrupoVisita = c.CodigoGrupoVisita
    LEFT JOIN Visita v ON v.CodigoProyecto = c.CodigoProyecto AND v.CodigoGrupoVisita = c.CodigoGrupoVisita AND v.CodigoVisita = c.CodigoVisita
    LEFT JOIN Formato f ON f.IdFormato = c.IdFormato
    WHERE c.Codigo = $1 AND c.CodigoLocal = $2 AND c.CodigoProyecto = $3
    ORDER BY c.FechaVisita, c.IdCabecera
$$;

-- Participants: header codes at that site and project containing @Codigo; sex read as SPS_GENERO_FORMATO does, named from the 'Sexo' list in @IdIdioma.
CREATE OR REPLACE FUNCTION SPS_PACIENTE_PTID(CodigoProyecto integer, CodigoLocal integer, IdIdioma varchar DEFAULT NULL, Codigo varchar DEFAULT NULL)
RETURNS TABLE (Codigo varchar, Nombres varchar, Sexo varchar, DescripcionSexo varchar, FechaPrimerRegistro timestamp,
               FechaUltimoRegistro timestamp, Registros integer)
LANGUAGE sql AS $$
    SELECT c.Codigo, (array_agg(c.Nombres ORDER BY c.FechaVisita DESC NULLS LAST, c.IdCabecera DESC))[1], s.Valor,
           (SELECT pa.Descripcion FROM Parametro pa JOIN Combo k ON k.IdCombo = pa.IdCombo AND upper(k.Descripcion) = 'SEXO'
            WHERE pa.IdIdioma = $3 AND pa.CodigoParametro = s.Valor ORDER BY pa.IdCombo LIMIT 1),
           min(c.FechaVisita), max(c.FechaVisita), count(*)::integer
    FROM Cabecera c
    LEFT JOIN LATERAL (SELECT g.Sexo AS Valor FROM SPS_GENERO_FORMATO(c.Codigo, $1) g) s ON true
    WHERE c.CodigoProyecto = $1 AND c.CodigoLocal = $2 AND strpos(c.Codigo, coalesce($4, '')) > 0
    GROUP BY c.Codigo, s.Valor
    ORDER BY c.Codigo
$$;
