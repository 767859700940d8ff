CREATE OR REPLACE FUNCTION SPI_LOCAL(CodigoOrganizacion integer, DescripcionCorta varchar DEFAULT NULL, DescripcionLocal varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO Local (CodigoOrganizacion, DescripcionCorta, DescripcionLocal, Estado) VALUES ($1, $2, $3, 1) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_LOCAL(CodigoLocal integer, CodigoOrganizacion integer, DescripcionCorta varchar DEFAULT NULL,
                                     DescripcionLocal varchar DEFAULT NULL, Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE Local l SET CodigoOrganizacion = $2, DescripcionCorta = $3, DescripcionLocal = $4, Estado = $5, FechaModificacion = now()
        WHERE l.CodigoLocal = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

-- The sites to choose from (sedes): the organisation's active sites (Estado 1).
CREATE OR REPLACE FUNCTION SPS_LOCAL(CodigoOrganizacion integer)
RETURNS TABLE (CodigoLocal integer, CodigoOrganizacion integer, DescripcionCorta varchar, DescripcionLocal varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT l.CodigoLocal, l.CodigoOrganizacion, l.DescripcionCorta, l.DescripcionLocal, l.Estado
    FROM Local l WHERE l.CodigoOrganizacion = $1 AND l.Estado = 1 ORDER BY l.DescripcionCorta, l.CodigoLocal
$$;

CREATE OR REPLACE FUNCTION SPS_LOCAL_ORGANIZACION(CodigoOrganizacion integer)
RETURNS TABLE (CodigoLocal integer, CodigoOrganizacion integer, DescripcionCorta varchar, DescripcionLocal varchar, Estado integer,
               FechaCreacion timestamp, FechaModificacion timestamp)
LANGUAGE sql AS $$
    SELECT l.CodigoLocal, l.CodigoOrganizacion, l.DescripcionCorta, l.DescripcionLocal, l.Estado, l.FechaCreacion, l.FechaModificacion
    FROM Local l WHERE l.CodigoOrganizacion = $1 ORDER BY l.CodigoLocal
$$;

CREATE OR REPLACE FUNCTION SPI_PROYECTOS_ORGANIZACION(CodOrganizacion integer, CodigoProyecto integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO ProyectoOrganizacion (CodigoOrganizacion, CodigoProyecto) VALUES ($1, $2) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_PROYECTOS_ORGANIZACION(CodOrganizacion integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM ProyectoOrganizacion po WHERE po.CodigoOrganizacion = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_ASIGNAR_PROYECTOS_LOCAL(CodOrganizacion integer)
RETURNS TABLE (CodigoOrganizacion integer, CodigoProyecto integer, DescripcionCorta varchar, DescripcionProyecto varchar, Estado integer,
               FechaCreacion timestamp)
LANGUAGE sql AS $$
    SELECT po.CodigoOrganizacion, p.CodigoProyecto, p.DescripcionCorta, p.DescripcionProyecto, p.Estado, po.FechaCreacion
    FROM ProyectoOrganizacion po JOIN Proyecto p ON p.CodigoProyecto = po.CodigoProyecto
    WHERE po.CodigoOrganizacion = $1 ORDER BY p.CodigoProyecto
$$;

CREATE OR REPLACE FUNCTION SPI_COMBO(Descripcion varchar DEFAULT NULL)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO Combo (Descripcion, Estado) VALUES ($1, 1) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_COMBO(IdCombo integer, Descripcion varchar DEFAULT NULL, Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (UPDATE Combo k SET Descripcion = $2, Estado = $3 WHERE k.IdCombo = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_COMBO_LISTA()
RETURNS TABLE (IdCombo integer, Descripcion varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT k.IdCombo, k.Descripcion, k.Estado FROM Combo k ORDER BY k.IdCombo
$$;

CREATE OR REPLACE FUNCTION SPS_COMBO_ID(IdCombo integer)
RETURNS TABLE (IdCombo integer, Descripcion varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT k.IdCombo, k.Descripcion, k.Estado FROM Combo k WHERE k.IdCombo = $1
$$;

CREATE OR REPLACE FUNCTION SPI_PARAMETRO(IdCombo integer, IdIdioma varchar, CodigoParametro varchar, Descripcion varchar DEFAULT NULL,
                                         Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO Parametro (IdCombo, IdIdioma, CodigoParametro, Descripcion, Estado) VALUES ($1, $2, $3, $4, $5) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_PARAMETRO(IdCombo integer, IdIdioma varchar, CodigoParametro varchar, Descripcion varchar DEFAULT NULL,
                                         Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE Parametro p SET Descripcion = $4, Estado = $5
        WHERE p.IdCombo = $1 AND p.IdIdioma = $2 AND p.CodigoParametro = $3 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_PARAMETRO(IdCombo integer, IdIdioma varchar, CodigoParametro varchar)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM Parametro p WHERE p.IdCombo = $1 AND p.IdIdioma = $2 AND p.CodigoParametro = $3 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_PARAMETRO_ID(IdCombo integer, IdIdioma varchar, CodigoParametro varchar)
RETURNS TABLE (IdCombo integer, IdIdioma varchar, CodigoParametro varchar, Descripcion varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT p.IdCombo, p.IdIdioma, p.CodigoParametro, p.Descripcion, p.Estado
    FROM Parametro p WHERE p.IdCombo = $1 AND p.IdIdioma = $2 AND p.CodigoParametro = $3
$$;

CREATE OR REPLACE FUNCTION SPS_PARAMATRO_LISTA(IdCombo integer)
RETURNS TABLE (IdCombo integer, IdIdioma varchar, CodigoParametro varchar, Descripcion varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT p.IdCombo, p.IdIdioma, p.CodigoParametro, p.Descripcion, p.Estado
    FROM Parametro p WHERE p.IdCombo = $1 ORDER BY p.IdIdioma, p.CodigoParametro
$$;
