''' <summary>
''' Creates two projects and deactivates the second with state 0, then checks that
''' ProjectImageData's project list shows the first one's short name and the second one's state 0,
''' and that the patient-image list has Codigo and RutaImagen columns.
''' </summary>
Public Class ProjectImageDataTests
    <Fact>
    Public Sub I1_ProjectsAndImages()
        Dim pj As New CDProyecto(), im As New ProjectImageData(), a = Fresh.Code(), b = Fresh.Code()
        pj.InsertarProyecto(a, "A", "A", "es", "u") : pj.InsertarProyecto(b, "B", "B", "es", "u")
        pj.EditarProyecto(b, "B", "B", "u", 0)
        Dim t = im.ListarProyecto()
        Assert.Equal("A", CStr(t.Select("CodigoProyecto = " & a)(0)("DescripcionCorta")))
        Assert.Equal(0, CInt(t.Select("CodigoProyecto = " & b)(0)("Estado")))
        Dim i = im.ListarPacienteImag()
        Assert.True(i.Columns.Contains("Codigo") AndAlso i.Columns.Contains("RutaImagen"))
    End Sub
End Class
