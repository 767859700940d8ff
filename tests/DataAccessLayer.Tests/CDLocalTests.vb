''' <summary>
''' Checks CDLocal's sites, organisation–project links, combos and combo items, reading each row
''' back through the class's own listing methods. The Org1 collection keeps these tests from running
''' alongside CDProyectoTests, which shares it. L2 clears every project assignment of organisation 1
''' and expects none left, while P2 assigns a project there and expects to see it.
''' </summary>
<Collection("Org1")>
Public Class CDLocalTests
    Private ReadOnly lo As New CDLocal()

    ''' <summary>
    ''' Returns the organisation 2 row whose short description equals corta. The site must already
    ''' exist, because with no match the (0) index throws.
    ''' </summary>
    Private Function Site(corta As String) As DataRow
        Return lo.ListarLocalOrganizacion(2).Select("DescripcionCorta = '" & corta & "'")(0)
    End Function

    Private Function ComboId(d As String) As Integer
        ' The combo is found by exact description, so descriptions made in one test must differ.
        Return CInt(lo.ListaCombos().Select("Descripcion = '" & d & "'")(0)("IdCombo"))
    End Function

    <Fact>
    Public Sub L1_Sites()
        Dim a = Fresh.Text("A"), b = Fresh.Text("B")
        Assert.Equal(1, lo.InsertarLocal(2, "Sede " & a, a)) : Assert.Equal(1, lo.InsertarLocal(2, "Sede " & b, b))
        Dim ra = Site(a), rb = Site(b)
        ' Codes grow with each insert, so the second site gets the larger code.
        Assert.True(CInt(rb("CodigoLocal")) > CInt(ra("CodigoLocal")))
        Assert.Equal(1, CInt(ra("Estado"))) : Assert.Equal("Sede " & a, CStr(ra("DescripcionLocal")))
        Assert.Equal(1, lo.EditarLocal(ra("CodigoLocal"), 2, "Cerrada", a, 0))
        Assert.Equal("Cerrada", CStr(Site(a)("DescripcionLocal")))
        ' EditarLocal set site a to state 0. ListarSede drops it, though ListarLocalOrganizacion
        ' still returns it.
        Dim sedes = CDProyectoTests.Col(lo.ListarSede(2), "DescripcionCorta")
        Assert.DoesNotContain(a, sedes) : Assert.Contains(b, sedes)
    End Sub

    <Fact>
    Public Sub L2_OrganisationProjects()
        Dim pj As New CDProyecto(), a = Fresh.Code(), b = Fresh.Code()
        pj.InsertarProyecto(a, "A", "A", "es", "u") : pj.InsertarProyecto(b, "B", "B", "es", "u")
        Assert.Equal(1, lo.AsignarProyecto(1, a)) : Assert.Equal(1, lo.AsignarProyecto(1, b))
        Dim asg = CDProyectoTests.Col(lo.ListarProyectosAsignados(1), "CodigoProyecto")
        Assert.Contains(a.ToString(), asg) : Assert.Contains(b.ToString(), asg)
        ' At least 2, not exactly 2, because other tests also assign projects to organisation 1.
        ' The return counts every assignment removed.
        Assert.True(lo.QuitarProyectos(1) >= 2)
        Assert.Equal(0, lo.ListarProyectosAsignados(1).Rows.Count)
        Assert.Equal(0, pj.ListarProyectoOrganizacion(1).Rows.Count)
    End Sub

    <Fact>
    Public Sub L3_Combos()
        Dim a = Fresh.Text("C"), b = Fresh.Text("C")
        Assert.Equal(1, lo.NewCombo(a)) : Assert.Equal(1, lo.NewCombo(b))
        Dim ia = ComboId(a), ib = ComboId(b)
        Assert.True(ib > ia)
        Assert.Equal(1, lo.EditCombo(ia, a & "x", 0))
        Dim r = lo.ListaCombosxID(ia).Rows(0)
        Assert.Equal(a & "x", CStr(r("Descripcion"))) : Assert.Equal(0, CInt(r("Estado")))
        Assert.Equal(1, CInt(lo.ListaCombosxID(ib).Rows(0)("Estado")))
    End Sub

    <Fact>
    Public Sub L4_ComboItems()
        Dim d = Fresh.Text("C")
        lo.NewCombo(d)
        Dim id = ComboId(d)
        Assert.Equal(1, lo.NewParametro(id, "es", "1", "Uno", 1))
        Assert.Equal(1, lo.NewParametro(id, "en", "1", "One", 1))
        Assert.Equal(1, lo.NewParametro(id, "es", "2", "Dos", 1))
        Assert.Equal(1, lo.EditParametro(id, "en", "1", "First", 0))
        Dim r = lo.ListaItemsxId(id, "en", "1").Rows(0)
        Assert.Equal("First", CStr(r("Descripcion"))) : Assert.Equal(0, CInt(r("Estado")))
        Assert.Equal(1, lo.DeleteParametro(id, "es", "2"))
        ' The listing spans all languages and keeps the inactive en item. Editing en/1 left es/1
        ' untouched, and es/2 is gone.
        Assert.Equal({"First", "Uno"}, CDProyectoTests.Col(lo.ListaItemsxIdCombo(id), "Descripcion"))
    End Sub
End Class
