' A project with group 1 (visits 1, 2), a site, forms F0 (either sex) and F2 (female) and F0's questions DIST and SEXO.
Friend Class ProyectoRig
    ''' <summary>
    ''' Field initializers run before the body of Sub New, so P and Loc already hold a new project
    ''' and site when the constructor builds on them.
    ''' </summary>
    Public P As Integer = NewProject(), Loc As Integer = NewSite(), S As String
    ''' <summary>
    ''' F maps form mnemonic (F0, F2) to IdFormato, and Q maps question mnemonic (DIST, SEXO) to
    ''' IdPregunta. Both are filled in the constructor.
    ''' </summary>
    Public F As New Dictionary(Of String, String), Q As New Dictionary(Of String, String)

    Public Sub New()
        Dim pj As New CDProyecto(), fo As New CDFormato(), pr As New CDPregunta()
        pj.InsertarGrupo(P, 1, "G", 1, "u", 1)
        ' Group 1 gets visit 1 with order 1 and visit 2 with order 2.
        pj.InsertarVisita(P, 1, 1, "V1", "v1", 1, "u", 1) : pj.InsertarVisita(P, 1, 2, "V2", "v2", 2, "u", 1)
        ' The ninth argument is the form's sex: F0 gets 0 and F2 gets 2. P7's per-sex counts
        ' depend on this.
        For Each sx In {0, 2} : fo.InsertarFormato("F" & sx, "T", "", "", "", "01", "es", P, sx, "u", "1") : Next
        ' Forms are keyed by Nemotecnico, which works because the project holds only these two.
        For Each r As DataRow In fo.GetFormatos(P).Rows : F(r("Nemotecnico")) = r("IdFormato").ToString() : Next
        fo.InsertarSeccion(F("F0"), "S", "", 1)
        S = fo.GetSeccionPorFormato(F("F0")).Rows(0)("IdSeccion").ToString()
        pr.InsertarPregunta(F("F0"), S, "DIST", "G", "", 0, "TX", 1, "", "", "", "u", "", 0, "", "", "", "", Nothing)
        ' SEXO is a CB question on combo 1, so its answers are described through that combo's
        ' items.
        pr.InsertarPregunta(F("F0"), S, "SEXO", "G", "", 0, "CB", 1, "", "", "", "u", "", 0, "", "", "", "", 1)
        For Each r As DataRow In pr.GetPreguntasPorSeccion(F("F0"), S).Rows : Q(r("Nemotecnico")) = r("IdPregunta").ToString() : Next
    End Sub

    ''' <summary>
    ''' Writes a header for F0 in group 1, then answers DIST or SEXO only when a value is given, and
    ''' returns the header id. An omitted answer leaves no detail row at all.
    ''' </summary>
    Public Function Cab(ptid As String, fecha As String, Optional visita As Integer = 1, Optional dist As String = Nothing, Optional sexo As String = Nothing) As Integer
        Dim re As New CDRespuesta(), h = re.InsertarCabecera(ptid, fecha, 1, visita, "N" & ptid, F("F0"), Loc, P, "u", 1, 1)
        If dist IsNot Nothing Then re.InsertarDetalle(h, F("F0"), S, Q("DIST"), dist)
        If sexo IsNot Nothing Then re.InsertarDetalle(h, F("F0"), S, Q("SEXO"), sexo)
        Return h
    End Function
End Class

''' <summary>
''' Shares the Org1 collection with CDLocalTests, so the two never run at the same time against
''' organisation 1.
''' </summary>
<Collection("Org1")>
Public Class CDProyectoTests
    Private ReadOnly pj As New CDProyecto()

    ''' <summary>
    ''' Returns one column as strings in row order. DBNull becomes an empty string, which several
    ''' assertions compare against.
    ''' </summary>
    Friend Shared Function Col(t As DataTable, c As String) As List(Of String)
        Return t.Rows.Cast(Of DataRow)().Select(Function(r) r(c).ToString()).ToList()
    End Function

    <Fact>
    Public Sub P1_OrganisationsAndServices()
        Dim orgs = Col(pj.ListarOrganizacion(), "CodigoOrganizacion")
        Assert.Contains("1", orgs) : Assert.Contains("2", orgs)
        ' These exact lists come from the seeded service types of organisations 1 and 2.
        Assert.Equal({"1", "2", "3"}, Col(pj.ListarTipoServicio(1), "CodigoTipoServicio"))
        Assert.Equal({"4", "5"}, Col(pj.ListarTipoServicio(2), "CodigoTipoServicio"))
    End Sub

    <Fact>
    Public Sub P2_Projects()
        Dim a = NewProject(), b = NewProject()
        Dim r = pj.ObtenerProyecto(a).Rows(0)
        ' NewProject gives the description Proyecto plus the code, and state 1.
        Assert.Equal("Proyecto " & a, CStr(r("DescripcionProyecto"))) : Assert.Equal(1, CInt(r("Estado")))
        Dim act = Col(pj.ListarProyectosActivos(), "CodigoProyecto")
        Assert.Contains(a.ToString(), act) : Assert.Contains(b.ToString(), act)
        Assert.Equal(1, pj.EditarProyecto(b, "B", "Cerrado", "v", 0))
        Assert.Equal("Cerrado", CStr(pj.ObtenerProyecto(b).Rows(0)("DescripcionProyecto")))
        act = Col(pj.ListarProyectosActivos(), "CodigoProyecto")
        ' Setting state 0 through EditarProyecto removes b from the active list.
        Assert.Contains(a.ToString(), act) : Assert.DoesNotContain(b.ToString(), act)
        Assert.Equal(1, New CDLocal().AsignarProyecto(1, a))
        Dim org = Col(pj.ListarProyectoOrganizacion(1), "CodigoProyecto")
        Assert.Contains(a.ToString(), org) : Assert.DoesNotContain(b.ToString(), org)
    End Sub

    <Fact>
    Public Sub P3_VisitGroups()
        Dim p = NewProject()
        Assert.Equal(1, pj.InsertarGrupo(p, 1, "Tamizaje", 2, "u", 1))
        Assert.Equal(1, pj.InsertarGrupo(p, 2, "Basal", 1, "u", 1))
        ' Groups list by their order, not their code: group 2 has order 1, so it comes first.
        Assert.Equal({"2", "1"}, Col(pj.ListarGrupos(p), "CodigoGrupoVisita"))
        Assert.Equal(1, pj.EditarGrupo(p, 1, "Tamizaje b", 0, "v", 1))
        ' Order 0 moves group 1 to the front.
        Assert.Equal({"Tamizaje b", "Basal"}, Col(pj.ListarGrupos(p), "DescripcionGrupoVisita"))
        Assert.Equal(1, pj.EliminarGrupo(p, 2))
        Assert.Equal({"1"}, Col(pj.ListarGrupos(p), "CodigoGrupoVisita"))
    End Sub

    <Fact>
    Public Sub P4_Visits()
        Dim p = NewProject()
        pj.InsertarGrupo(p, 1, "G", 1, "u", 1)
        Assert.Equal(1, pj.InsertarVisita(p, 1, 1, "Visita 1", "V1", 2, "u", 1))
        Assert.Equal(1, pj.InsertarVisita(p, 1, 2, "Visita 2", "V2", 1, "u", 1))
        ' Visits also sort by order, and visit 2 has order 1.
        Assert.Equal({"2", "1"}, Col(pj.ListarEtapasPorGrupo(p, 1), "CodigoVisita"))
        Assert.Equal(1, pj.EditarVisita(p, 1, 2, "Visita dos", "V2", 3, "v", 1))
        Assert.Equal({"Visita 1", "Visita dos"}, Col(pj.ListarEtapasPorGrupo(p, 1), "DescripcionVisita"))
        Assert.Equal(1, pj.EliminarVisita(p, 1, 1))
        Assert.Equal({"2"}, Col(pj.ListarEtapasPorGrupo(p, 1), "CodigoVisita"))
    End Sub

    <Fact>
    Public Sub P5_PTIDs()
        Dim x As New ProyectoRig(), k = Fresh.Text("K"), z = Fresh.Text("Z")
        For Each n In {k & "1", k & "2", z} : Assert.Equal(1, pj.InsertarPTID(x.Loc, x.P, n)) : Next
        x.Cab(k & "1", "10/01/2024")
        ' Only unused codes starting with k are removed. k2 goes; k1 stays because it has a
        ' header, and z stays because it lacks the prefix. The count is therefore 1.
        Assert.Equal(1, pj.LimpiarPTIDs(k, x.Loc, x.P))
        Assert.Equal({k & "1", z}, Col(pj.ListarPTIDs(x.Loc, x.P), "Numero"))
        Assert.Equal(1, pj.EliminarPTID(z, x.Loc, x.P))
        Assert.Equal({k & "1"}, Col(pj.ListarPTIDs(x.Loc, x.P), "Numero"))
    End Sub

    <Fact>
    Public Sub P6_Geography()
        Dim x As New ProyectoRig(), a = Fresh.Text("A"), b = Fresh.Text("B")
        x.Cab(a, "10/01/2024", dist:="150122") : x.Cab(b, "10/02/2024", dist:="150104")
        ' Each header answers DIST with a district code. The listing gives one description per
        ' code answered.
        Assert.Equal({"Barranco", "Miraflores"}, Col(pj.ListarDistrito(x.P), "Descripcion"))
        ' Dates are read day first, so 10/01/2024 is 10 January, the earlier of the two headers.
        Assert.Equal(New DateTime(2024, 1, 10), CDate(pj.ListarGeo_fecha(x.P).Rows(0)("FechaPrimerRegistro")))
        ' An empty argument leaves that filter off. Here only the January range applies, so b,
        ' dated 10 February, is left out. The next call drops the dates and filters by code alone.
        Dim m = pj.ListarGeo_PTIDMAPA("", x.P, "01/01/2024", "31/01/2024", "")
        Assert.Equal({a}, Col(m, "Codigo")) : Assert.Equal("Miraflores", CStr(m.Rows(0)("Distrito")))
        Assert.Equal({b}, Col(pj.ListarGeo_PTIDMAPA("", x.P, "", "", "150104"), "Codigo"))
    End Sub

    <Fact>
    Public Sub P7_ParticipantVisits()
        Dim x As New ProyectoRig(), a = Fresh.Text("A"), b = Fresh.Text("B"), us As New CDUsuario(), fo As New CDFormato()
        us.InsertarUsuario(x.Loc, Fresh.Text("u"), "N", "N", "N", "n@x.org", 1, 1)
        Dim u = us.ListarUsuariosLocal(x.Loc).Rows(0)("CodigoUsuario").ToString()
        us.AsignarServicio(u, 1)
        ' Routes visit 1 to F0 and F2, and visit 2 to F2 only.
        For Each r In {(1, "F0"), (1, "F2"), (2, "F2")} : fo.InsertarRutaFormato(x.P, 1, r.Item1, x.Loc, 1, x.F(r.Item2), "u") : Next
        Dim h = x.Cab(a, "10/01/2024", sexo:="2")
        x.Cab(b, "11/01/2024", 2)
        Dim v = pj.ListarVisitasCantidad(x.P, 1, 2, a, u)
        ' The third argument is a sex. For 2, both forms count, giving 2 at visit 1 and 1 at visit
        ' 2. Participant a has one header, at visit 1.
        Assert.Equal({"2", "1"}, Col(v, "Cantidad")) : Assert.Equal({"1", "0"}, Col(v, "Registrados"))
        ' For sex 1 the sex-2 form F2 drops out, leaving 1 and 0.
        Assert.Equal({"1", "0"}, Col(pj.ListarVisitasCantidad(x.P, 1, 1, a, u), "Cantidad"))
        Assert.Equal({h.ToString()}, Col(pj.ListarCabecera(a, x.Loc, x.P), "IdCabecera"))
        Dim pa = pj.GetListarPacientesPTID(x.P, x.Loc, "en", "")
        ' a answered SEXO 2, shown in English as Female. b has no SEXO answer, so its description
        ' is empty.
        Assert.Equal({a, b}, Col(pa, "Codigo")) : Assert.Equal({"Female", ""}, Col(pa, "DescripcionSexo"))
        Assert.Equal({b}, Col(pj.GetListarPacientesPTID(x.P, x.Loc, "en", b), "Codigo"))
    End Sub

    <Fact>
    Public Sub RefusedDuplicateProject_And_DeleteOfMissing()
        Dim a = NewProject()
        ' A project code that already exists is refused with -1, and the first description stays.
        Assert.Equal(-1, pj.InsertarProyecto(a, "X", "Otro", "es", "u"))
        Assert.Equal("Proyecto " & a, CStr(pj.ObtenerProyecto(a).Rows(0)("DescripcionProyecto")))
        ' Deleting a code that was never inserted returns 0.
        Assert.Equal(0, pj.EliminarPTID("NADA", 1, a))
    End Sub
End Class
