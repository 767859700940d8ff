CREATE OR REPLACE FUNCTION SPS_PROYECTOS_PROYECTO()
RETURNS TABLE (CodigoProyecto integer, DescripcionCorta varchar, DescripcionProyecto varchar, IdIdioma varchar, Estado integer)
LANGUAGE sql AS $$
    SELECT p.CodigoProyecto, p.DescripcionCorta, p.DescripcionProyecto, p.IdIdioma, p.Estado FROM Proyecto p ORDER BY p.CodigoProyecto
$$;

CREATE OR REPLACE FUNCTION SPS_PACIENTE_IMAGE()
RETURNS TABLE (IdImagen integer, CodigoProyecto integer, DescripcionProyecto varchar, CodigoLocal integer, Codigo varchar,
               RutaImagen varchar, Descripcion varchar, FechaCreacion timestamp)
LANGUAGE sql AS $$
    SELECT i.IdImagen, i.CodigoProyecto, p.DescripcionProyecto, i.CodigoLocal, i.Codigo, i.RutaImagen, i.Descripcion, i.FechaCreacion
    FROM PacienteImagen i LEFT JOIN Proyecto p ON p.CodigoProyecto = i.CodigoProyecto ORDER BY i.IdImagen
$$;
