CREATE OR REPLACE FUNCTION SPS_VERIFICAUSUARIO(LoginUsuario text, ContrasenaUsuario text, IP text DEFAULT NULL)
RETURNS TABLE ("CodigoUsuario" integer, CodigoLocal integer, CodigoOrganizacion integer, "LoginUsuario" varchar, NombreUsuario varchar,
               Sobrenombre varchar, Iniciales varchar, correo varchar, CondiPass integer, Estado integer, "IP" varchar, FechaUltimoAcceso timestamp)
LANGUAGE sql AS $$
    WITH u AS (
        UPDATE Usuario SET IP = $3, FechaUltimoAcceso = now()
        WHERE LoginUsuario = $1 AND ContrasenaUsuario = encode(sha256(convert_to($2, 'UTF8')), 'hex') AND Estado = 1
        RETURNING *)
    SELECT u.CodigoUsuario, u.CodigoLocal, l.CodigoOrganizacion, u.LoginUsuario, u.NombreUsuario, u.Sobrenombre, u.Iniciales,
           u.correo, u.CondiPass, u.Estado, u.IP, u.FechaUltimoAcceso
    FROM u LEFT JOIN Local l ON l.CodigoLocal = u.CodigoLocal
$$;

CREATE OR REPLACE FUNCTION SPS_SELECCIONAUSUARIO(CodigoUsuario integer, IP text DEFAULT NULL)
RETURNS TABLE ("CodigoUsuario" integer, CodigoLocal integer, CodigoOrganizacion integer, LoginUsuario varchar, NombreUsuario varchar,
               Sobrenombre varchar, Iniciales varchar, correo varchar, CondiPass integer, Estado integer, "IP" varchar, FechaUltimoAcceso timestamp)
LANGUAGE sql AS $$
    WITH u AS (
        UPDATE Usuario SET IP = $2, FechaUltimoAcceso = now() WHERE CodigoUsuario = $1 RETURNING *)
    SELECT u.CodigoUsuario, u.CodigoLocal, l.CodigoOrganizacion, u.LoginUsuario, u.NombreUsuario, u.Sobrenombre, u.Iniciales,
           u.correo, u.CondiPass, u.Estado, u.IP, u.FechaUltimoAcceso
    FROM u LEFT JOIN Local l ON l.CodigoLocal = u.CodigoLocal
$$;

CREATE OR REPLACE FUNCTION SPS_LISTAR_MENU_OPCIONES_USUARIO(CodigoUsuario integer)
RETURNS TABLE (IdMenuOpcion integer, IdMenuPadre integer, Descripcion varchar, Url varchar, Orden integer)
LANGUAGE sql AS $$
    SELECT m.IdMenuOpcion, m.IdMenuPadre, m.Descripcion, m.Url, m.Orden
    FROM MenuOpcion m
    WHERE m.Estado = 1 AND EXISTS (
        SELECT 1 FROM UsuarioRol ur JOIN RolMenuOpcion rm ON rm.CodigoRol = ur.CodigoRol
        JOIN Rol r ON r.CodigoRol = ur.CodigoRol AND r.Estado = 1
        WHERE ur.CodigoUsuario = $1 AND rm.IdMenuOpcion = m.IdMenuOpcion)
    ORDER BY coalesce(m.IdMenuPadre, m.IdMenuOpcion), m.IdMenuPadre NULLS FIRST, m.Orden
$$;

-- The user's sites: the site (Local) the user belongs to; @Usuario is the CodigoUsuario.
CREATE OR REPLACE FUNCTION SPS_X_OBTENER_USUARIO_LOCAL(Usuario integer)
RETURNS TABLE (CodigoLocal integer, CodigoOrganizacion integer, DescripcionCorta varchar, DescripcionLocal varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT l.CodigoLocal, l.CodigoOrganizacion, l.DescripcionCorta, l.DescripcionLocal, l.Estado
    FROM Usuario u JOIN Local l ON l.CodigoLocal = u.CodigoLocal
    WHERE u.CodigoUsuario = $1
$$;

-- One row: AnteriorCorrecta = 1 when the user of that site has ContrasenaAnterior; NuevaAceptable = 1 when the new one has 6+ characters and differs from the old.
CREATE OR REPLACE FUNCTION SPS_ValidaContrasena(ContrasenaAnterior text, NuevaContrasena text, CodigoUsuario integer, CodigoLocal integer DEFAULT NULL)
RETURNS TABLE (AnteriorCorrecta integer, NuevaAceptable integer)
LANGUAGE sql AS $$
    SELECT (EXISTS (SELECT 1 FROM Usuario u WHERE u.CodigoUsuario = $3 AND u.CodigoLocal IS NOT DISTINCT FROM coalesce($4, u.CodigoLocal)
                    AND u.ContrasenaUsuario = encode(sha256(convert_to($1, 'UTF8')), 'hex')))::integer,
           (coalesce(length($2), 0) >= 6 AND $2 IS DISTINCT FROM $1)::integer
$$;

CREATE OR REPLACE FUNCTION SPU_GrabaContrasena(NuevaContrasena text, CodigoUsuario integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE Usuario SET ContrasenaUsuario = encode(sha256(convert_to($1, 'UTF8')), 'hex'), CondiPass = 0, FechaModificacion = now()
        WHERE CodigoUsuario = $2 AND coalesce($1, '') <> '' RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_CAMBIAR_CLAVE(CodigoUsuario integer, ContrasenaAnterior text, NuevaContrasena text)
RETURNS TABLE (Resultado integer) LANGUAGE sql AS $$
    WITH x AS (
        UPDATE Usuario SET ContrasenaUsuario = encode(sha256(convert_to($3, 'UTF8')), 'hex'), CondiPass = 0, FechaModificacion = now()
        WHERE CodigoUsuario = $1 AND ContrasenaUsuario = encode(sha256(convert_to($2, 'UTF8')), 'hex') AND coalesce($3, '') <> ''
        RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_RESET_PASSWORD(CodigoUsuario integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE Usuario SET ContrasenaUsuario = encode(sha256(convert_to(LoginUsuario, 'UTF8')), 'hex'), CondiPass = 1, FechaModificacion = now()
        WHERE CodigoUsuario = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPI_USUARIO(CodigoLocal integer, LoginUsuario text, NombreUsuario text DEFAULT NULL, Sobrenombre text DEFAULT NULL,
                                       Iniciales text DEFAULT NULL, correo text DEFAULT NULL, CondiPass integer DEFAULT 1, Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        INSERT INTO Usuario (CodigoLocal, LoginUsuario, NombreUsuario, Sobrenombre, Iniciales, correo, ContrasenaUsuario, CondiPass, Estado)
        VALUES ($1, $2, $3, $4, $5, $6, encode(sha256(convert_to($2, 'UTF8')), 'hex'), coalesce($7, 1), coalesce($8, 1))
        RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPU_USUARIO(CodigoUsuario integer, CodigoLocal integer, LoginUsuario text, NombreUsuario text DEFAULT NULL,
                                       Sobrenombre text DEFAULT NULL, Iniciales text DEFAULT NULL, correo text DEFAULT NULL, Estado integer DEFAULT 1)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (
        UPDATE Usuario SET CodigoLocal = $2, LoginUsuario = $3, NombreUsuario = $4, Sobrenombre = $5, Iniciales = $6, correo = $7,
                           Estado = coalesce($8, 1), FechaModificacion = now()
        WHERE CodigoUsuario = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_USUARIO(CodigoUsuario integer)
RETURNS TABLE ("CodigoUsuario" integer, CodigoLocal integer, CodigoOrganizacion integer, LoginUsuario varchar, NombreUsuario varchar,
               Sobrenombre varchar, Iniciales varchar, correo varchar, CondiPass integer, Estado integer, IP varchar,
               FechaUltimoAcceso timestamp, FechaCreacion timestamp, FechaModificacion timestamp)
LANGUAGE sql AS $$
    SELECT u.CodigoUsuario, u.CodigoLocal, l.CodigoOrganizacion, u.LoginUsuario, u.NombreUsuario, u.Sobrenombre, u.Iniciales,
           u.correo, u.CondiPass, u.Estado, u.IP, u.FechaUltimoAcceso, u.FechaCreacion, u.FechaModificacion
    FROM Usuario u LEFT JOIN Local l ON l.CodigoLocal = u.CodigoLocal
    WHERE u.CodigoUsuario = $1
$$;

CREATE OR REPLACE FUNCTION SPS_USUARIO_LOCAL(CodigoLocal integer)
RETURNS TABLE (CodigoUsuario integer, "CodigoLocal" integer, LoginUsuario varchar, NombreUsuario varchar, Sobrenombre varchar,
               Iniciales varchar, correo varchar, CondiPass integer, Estado integer, FechaUltimoAcceso timestamp)
LANGUAGE sql AS $$
    SELECT u.CodigoUsuario, u.CodigoLocal, u.LoginUsuario, u.NombreUsuario, u.Sobrenombre, u.Iniciales, u.correo, u.CondiPass,
           u.Estado, u.FechaUltimoAcceso
    FROM Usuario u WHERE u.CodigoLocal = $1
    ORDER BY u.NombreUsuario, u.CodigoUsuario
$$;

-- One row: Existe = 1 when a user has that CodigoUsuario, else 0.
CREATE OR REPLACE FUNCTION SPS_EXISTE_USUARIO(CodigoUsuario integer)
RETURNS TABLE (Existe integer) LANGUAGE sql AS $$
    SELECT count(*)::integer FROM Usuario u WHERE u.CodigoUsuario = $1
$$;

-- One row: Existe = 1 when the text is a user's CodigoUsuario or LoginUsuario, else 0.
CREATE OR REPLACE FUNCTION SPS_EXISTE_USUARIO2(CodigoUsuario text)
RETURNS TABLE (Existe integer) LANGUAGE sql AS $$
    SELECT (EXISTS (SELECT 1 FROM Usuario u WHERE u.CodigoUsuario::text = $1 OR u.LoginUsuario = $1))::integer
$$;

CREATE OR REPLACE FUNCTION SPI_PROYECTOS_USUARIO(CodigoUsuario integer, CodigoProyecto integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO UsuarioProyecto (CodigoUsuario, CodigoProyecto) VALUES ($1, $2) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_PROYECTOS_USUARIO(CodigoUsuario integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM UsuarioProyecto WHERE CodigoUsuario = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_ASIGNAR_PROYECTOS_USUARIO(CodigoUsuario integer)
RETURNS TABLE (CodigoProyecto integer, DescripcionCorta varchar, DescripcionProyecto varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT p.CodigoProyecto, p.DescripcionCorta, p.DescripcionProyecto, p.Estado
    FROM UsuarioProyecto up JOIN Proyecto p ON p.CodigoProyecto = up.CodigoProyecto
    WHERE up.CodigoUsuario = $1
    ORDER BY p.CodigoProyecto
$$;

CREATE OR REPLACE FUNCTION SPS_PROYECTO_USUARIO(CodigoOrganizacion integer, CodigoUsuario integer)
RETURNS TABLE (CodigoProyecto integer, DescripcionCorta varchar, DescripcionProyecto varchar, IdIdioma varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT p.CodigoProyecto, p.DescripcionCorta, p.DescripcionProyecto, p.IdIdioma, p.Estado
    FROM UsuarioProyecto up
    JOIN ProyectoOrganizacion po ON po.CodigoProyecto = up.CodigoProyecto AND po.CodigoOrganizacion = $1
    JOIN Proyecto p ON p.CodigoProyecto = up.CodigoProyecto
    WHERE up.CodigoUsuario = $2
    ORDER BY p.CodigoProyecto
$$;

CREATE OR REPLACE FUNCTION SPS_SERVICIO_LOCAL(CodigoLocal integer)
RETURNS TABLE (CodigoTipoServicio integer, CodigoOrganizacion integer, Descripcion varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT t.CodigoTipoServicio, t.CodigoOrganizacion, t.Descripcion, t.Estado
    FROM Local l JOIN TipoServicio t ON t.CodigoOrganizacion = l.CodigoOrganizacion
    WHERE l.CodigoLocal = $1 AND t.Estado = 1
    ORDER BY t.CodigoTipoServicio
$$;

CREATE OR REPLACE FUNCTION SPI_SERVICIOS_USUARIO(CodigoUsuario integer, CodigoTipoServicio integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO UsuarioServicio (CodigoUsuario, CodigoTipoServicio) VALUES ($1, $2) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_SERVICIOS_USUARIO(CodigoUsuario integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM UsuarioServicio WHERE CodigoUsuario = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_SERVICIOS_USUARIO(CodigoUsuario integer)
RETURNS TABLE (CodigoTipoServicio integer, Descripcion varchar)
LANGUAGE sql AS $$
    SELECT t.CodigoTipoServicio, t.Descripcion
    FROM UsuarioServicio us JOIN TipoServicio t ON t.CodigoTipoServicio = us.CodigoTipoServicio
    WHERE us.CodigoUsuario = $1
    ORDER BY t.CodigoTipoServicio
$$;

CREATE OR REPLACE FUNCTION SPS_PERMISOS()
RETURNS TABLE (CodigoRol integer, Descripcion varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT r.CodigoRol, r.Descripcion, r.Estado FROM Rol r WHERE r.Estado = 1 ORDER BY r.CodigoRol
$$;

CREATE OR REPLACE FUNCTION SPI_PERMISOS_USUARIO(CodigoUsuario integer, CodigoRol integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (INSERT INTO UsuarioRol (CodigoUsuario, CodigoRol) VALUES ($1, $2) RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPD_PERMISOS_USUARIO(CodigoUsuario integer)
RETURNS integer LANGUAGE sql AS $$
    WITH x AS (DELETE FROM UsuarioRol WHERE CodigoUsuario = $1 RETURNING 1)
    SELECT count(*)::integer FROM x
$$;

CREATE OR REPLACE FUNCTION SPS_PERMISOS_USUARIO(CodigoUsuario integer)
RETURNS TABLE (CodigoRol integer, Descripcion varchar)
LANGUAGE sql AS $$
    SELECT r.CodigoRol, r.Descripcion
    FROM UsuarioRol ur JOIN Rol r ON r.CodigoRol = ur.CodigoRol
    WHERE ur.CodigoUsuario = $1
    ORDER BY r.CodigoRol
$$;

-- Next code: the lowest active registry Numero (CodigoIden) of the project and site that no header (Cabecera) of that project and site uses yet.
CREATE OR REPLACE FUNCTION SPS_AUTOGENERAR_CODIGO(CodigoProyecto integer, CodigoLocal integer)
RETURNS TABLE (Codigo varchar) LANGUAGE sql AS $$
    SELECT ci.Numero FROM CodigoIden ci
    WHERE ci.CodigoProyecto = $1 AND ci.CodigoLocal = $2 AND ci.Estado = 1
      AND NOT EXISTS (SELECT 1 FROM Cabecera c WHERE c.CodigoProyecto = $1 AND c.CodigoLocal = $2 AND c.Codigo = ci.Numero)
    ORDER BY length(ci.Numero), ci.Numero
    LIMIT 1
$$;
