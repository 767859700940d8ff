' Inserts the project given on the command line (code, short description, description) and lists the active projects.
Module Program
    Sub Main(args As String())
        Dim proyectos As New CDProyecto()
        Console.WriteLine(proyectos.InsertarProyecto(CInt(args(0)), args(1), args(2), "es", "example"))
        For Each row As DataRow In proyectos.ListarProyectosActivos().Rows
            Console.WriteLine(row("CodigoProyecto").ToString() & " " & row("DescripcionCorta").ToString() & " " & row("DescripcionProyecto").ToString())
        Next
    End Sub
End Module
