''' <summary>
''' xUnit tests that run CDFormato against the live database: forms, sections and section copying,
''' simple and conditional jumps with their question lists, calculations, CRF status texts, routes,
''' records and their export state, cross-form lookups and validations. Helpers build each fixture
''' with fresh names and assert that every insert reported exactly one row. Most inserts return a
''' count rather than an id, so the helpers find the new row's id by filtering the matching listing
''' on that fresh name. Headers are the exception: InsertarCabecera returns the new id directly.
''' </summary>
Public Class CDFormatoTests
    Private ReadOnly fo As New CDFormato()

    ''' <summary>
    ''' Adds group 1 and then visit 1 to a new project, so F7 and F8 can pass p, 1, 1 to reach that
    ''' visit.
    ''' </summary>
    Private Shared Function NewVisit() As Integer
        Dim p = NewProject(), pr As New CDProyecto()
        Assert.Equal(1, pr.InsertarGrupo(p, 1, "Grupo", 1, "1", 1))
        Assert.Equal(1, pr.InsertarVisita(p, 1, 1, "Visita", "V1", 1, "1", 1))
        Return p
    End Function

    ''' <summary>
    ''' sexo and tipo let a test build other kinds of forms; F10 uses type 03 and F8 uses sexo 2.
    ''' The fresh nemotecnico is spliced into a DataTable filter, so it must not contain a quote.
    ''' </summary>
    Private Function NewForm(p As Integer, Optional sexo As Integer = 0, Optional tipo As String = "01") As String
        Dim nemo = Fresh.Text("F")
        Assert.Equal(1, fo.InsertarFormato(nemo, "Titulo " & nemo, "Desc", "Instr", "Fin", tipo, "es", p, sexo, "1", "1.0"))
        Return fo.GetFormatos(p).Select("Nemotecnico = '" & nemo & "'")(0)("IdFormato").ToString()
    End Function

    Private Function NewSection(f As String, Optional orden As Integer = 1) As String
        Dim d = Fresh.Text("S")
        Assert.Equal(1, fo.InsertarSeccion(f, d, "Comentario", orden))
        Return fo.GetSeccionPorFormato(f).Select("Descripcion = '" & d & "'")(0)("IdSeccion").ToString()
    End Function

    Private Function NewQuestion(f As String, s As String, nemo As String) As String
        ' Nemotecnicos like P1 are reused across forms, so the id lookup relies on
        ' GetListaDePreguntasF listing only form f's questions.
        Assert.Equal(1, New CDPregunta().InsertarPregunta(f, s, nemo, "Glosa " & nemo, "", 0, "TX", 1, "", "", "", "1", "", 0, "", "", "", "", Nothing))
        Return fo.GetListaDePreguntasF(f).Select("Nemotecnico = '" & nemo & "'")(0)("IdPregunta").ToString()
    End Function

    Private Shared Function NewHeader(ptid As String, fecha As String, f As String, site As Integer, p As Integer) As Integer
        Dim h = New CDRespuesta().InsertarCabecera(ptid, fecha, 1, 1, "Ana", f, site, p, "1", 1, 1)
        Assert.True(h > 0)
        Return h
    End Function

    <Fact>
    Public Sub F1_Forms()
        Dim p = NewProject()
        Dim a = NewForm(p), b = NewForm(p, 2, "02")
        NewQuestion(a, NewSection(a), "P1")
        Dim nb = fo.GetFormatoUnico(b).Rows(0)("Nemotecnico").ToString()
        ' Keeps b's existing nemotecnico and changes the other fields; the trailing flags are then
        ' checked through Test = 1, GetFormatos2 and FormulariosTest.
        Assert.Equal(1, fo.EditarFormato(b, nb, "Nuevo", "D", "I", "T", "02", "en", p, 2, "1", "2.0", 0, 1))
        Dim r = fo.GetFormatoUnico(b).Rows(0)
        Assert.Equal("Nuevo", r("Titulo").ToString())
        Assert.Equal("en", r("IdIdioma").ToString())
        Assert.Equal(1, CInt(r("Test")))
        Assert.Equal(2, fo.GetFormatos(p).Rows.Count)
        ' After the edit, GetFormatos still lists both forms, but GetFormatos2 lists only a, and
        ' FormulariosTest shows b to a user assigned to the project.
        Dim activos = fo.GetFormatos2(p)
        Assert.Equal(1, activos.Rows.Count)
        Assert.Equal(a, activos.Rows(0)("IdFormato").ToString())
        ' Relies on lookup data: form type 03 and language es must already exist.
        Assert.Equal(1, fo.GetTipoFormato().Select("IdTipoDeFormato = '03'").Length)
        Assert.Equal(1, fo.GetIdioma().Select("IdIdioma = 'es'").Length)
        Dim u = NewUser(NewSite()).Code
        Assert.Equal(1, New CDUsuario().AsignarProyecto(u, p))
        Dim t = fo.FormulariosTest(u)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(b, t.Rows(0)("IdFormato").ToString())
        ' EliminarFormato answers with a row whose Resultado is 1 on success; the form's questions
        ' go with it.
        Assert.Equal(1, CInt(fo.EliminarFormato(a).Rows(0)("Resultado")))
        Assert.Equal(0, fo.GetFormatoUnico(a).Rows.Count)
        Assert.Equal(0, fo.GetListaDePreguntasF(a).Rows.Count)
        Assert.Equal(1, fo.GetFormatos(p).Rows.Count)
    End Sub

    <Fact>
    Public Sub F2_Sections()
        Dim p = NewProject()
        Dim a = NewForm(p), b = NewForm(p)
        ' s1 gets order 2 and s2 order 1, so s2 must come first when sections are listed by order.
        Dim s1 = NewSection(a, 2), s2 = NewSection(a, 1)
        Dim ide = CDPreguntaTests.Opciones(NewQuestion(a, s1, "P1"), "Si")
        ' A control on P1's label lets the copy below be checked for carrying controls along.
        Assert.Equal(1, New CDEtiqueta().InsertarControles(ide, "1", 1, 1, "NIN", 20, 0, 1, "", "Nota", 0))
        NewQuestion(a, s1, "P2")
        Assert.Equal(s2, fo.GetSeccionPorFormato(a).Rows(0)("IdSeccion").ToString())
        Assert.Equal(1, fo.EditarSeccion(a, s1, "Datos", "Nota", 3))
        Dim r = fo.GetSeccionUnica(a, s1).Rows(0)
        Assert.Equal("Datos", r("Descripcion").ToString())
        Assert.Equal(3, CInt(r("Orden")))
        ' The 6 is the total CopiarSeccion reports for exactly this setup; adding rows under s1
        ' above changes it.
        Assert.Equal(6, fo.CopiarSeccion(s1, a, b))
        Assert.Equal("Datos", fo.GetSeccionPorFormato(b).Rows(0)("Descripcion").ToString())
        Assert.Equal(2, fo.GetListaDePreguntasF(b).Rows.Count)
        ' The copy of P1 in b is found by its nemotecnico, and its label must hold the copied
        ' control.
        Dim copia = New CDEtiqueta().GetEtiquetaPregunta(New Guid(fo.GetListaDePreguntasF(b).Select("Nemotecnico = 'P1'")(0)("IdPregunta").ToString()))
        Assert.Equal(1, New CDEtiqueta().getControles(copia.Rows(0)("IdEtiqueta").ToString(), "1").Rows.Count)
        Assert.Equal(1, fo.EliminarSeccion(a, s2))
        Assert.Equal(0, fo.EliminarSeccion(a, s2))
        Assert.Equal(1, fo.GetSeccionPorFormato(a).Rows.Count)
    End Sub

    <Fact>
    Public Sub F3_SimpleJumps()
        Dim f = NewForm(NewProject()), s1 = NewSection(f, 1), s2 = NewSection(f, 2)
        Dim q1 = NewQuestion(f, s1, "P1"), q2 = NewQuestion(f, s2, "P2")
        Dim gf = New Guid(f), gs = New Guid(s1), gq = New Guid(q1)
        ' Value 1 jumps to q2 in s2 with flag 0, while value 2 has no target (Guid.Empty for both)
        ' and flag 1.
        Assert.Equal(1, fo.InsertarSaltoSimple(gf, gs, gq, "1", New Guid(s2), New Guid(q2), 0))
        Assert.Equal(1, fo.InsertarSaltoSimple(gf, gs, gq, "2", Guid.Empty, Guid.Empty, 1))
        Assert.Equal(2, fo.GetSaltoSimple(f, s1).Rows.Count)
        Dim r = fo.GetSaltoSimplePorValor(gf, gs, gq, "1").Rows(0)
        ' The destination question's nemotecnico and section come back joined to the jump row.
        Assert.Equal("P2", r("NemotecnicoDestino").ToString())
        Assert.Equal(s2, r("IdSeccionD").ToString())
        Assert.Equal(1, fo.EliminarSaltoSimple(gf, gs, gq, "2"))
        Assert.Equal(0, fo.EliminarSaltoSimple(gf, gs, gq, "2"))
        Assert.Equal(1, fo.GetSaltoSimple(f, s1).Rows.Count)
    End Sub

    <Fact>
    Public Sub F4_ConditionalJumps()
        Dim f = NewForm(NewProject()), s = NewSection(f)
        Dim q1 = NewQuestion(f, s, "P1"), q2 = NewQuestion(f, s, "P2"), q3 = NewQuestion(f, s, "P3")
        ' The insert returns the new row; IdOrden counts from 1 per question, as
        ' Rules_ConditionalJumps shows with 1 then 2.
        Dim r = fo.InsertarSaltoCondicional(f, s, q2, "P1=1", q3, 0).Rows(0)
        Assert.Equal(1, CInt(r("IdOrden")))
        Assert.Equal(q3, r("IdPreguntaDestino").ToString())
        ' An empty destination is accepted when the last argument is 1.
        fo.InsertarSaltoCondicional(f, s, q1, "P1>5", "", 1)
        ' A conditional jump is addressed by its question and IdOrden, here 1.
        Assert.Equal(1, fo.EditarSaltoCondicional(f, s, q2, 1, "P1=2", q3, 0))
        ' GetSaltoCondicional lists the jumps of every question in the section: one for q2 and one
        ' for q1.
        Assert.Equal(2, fo.GetSaltoCondicional(f, s).Rows.Count)
        r = fo.GetSaltoCondicionalIndividual(f, s, q2).Rows(0)
        Assert.Equal("P1=2", r("Expresion").ToString())
        Assert.Equal("P3", r("NemotecnicoDestino").ToString())
        Assert.Equal(1, fo.EliminarSaltoCondicional(f, s, q2, 1))
        Assert.Equal(0, fo.GetSaltoCondicionalIndividual(f, s, q2).Rows.Count)
        Assert.Equal(1, fo.GetSaltoCondicional(f, s).Rows.Count)
    End Sub

    <Fact>
    Public Sub F5_RuleQuestions()
        Dim p = NewProject(), f = NewForm(p), o = NewForm(p), s = NewSection(f)
        Dim q1 = NewQuestion(f, s, "P1"), q2 = NewQuestion(f, s, "P2"), x = NewQuestion(o, NewSection(o), "X")
        ' The condition uses X, a question of the other form o, so its origin form and stage are
        ' stored with it below.
        Dim ord = CInt(fo.InsertarSaltoCondicional(f, s, q2, "P1=1 AND X=2", "", 1).Rows(0)("IdOrden"))
        Assert.Equal(1, fo.InsertarSaltoCondicionalPregunta(f, s, q2, ord, q1, "P1", p, 1, 1, f))
        Assert.Equal(1, fo.InsertarSaltoCondicionalPregunta(f, s, q2, ord, x, "X", p, 1, 2, o))
        Dim t = fo.GetPreguntasSaltoCondicional(f, s, q2, ord)
        Assert.Equal(2, t.Rows.Count)
        Dim r = t.Select("IdNemotecnico = 'X'")(0)
        ' For X, the values passed after p come back as EtapaOrigen 2 and IdFormatoOrigen o.
        Assert.Equal(2, CInt(r("EtapaOrigen")))
        Assert.Equal(o, r("IdFormatoOrigen").ToString())
        Assert.Equal("Glosa X", r("Glosa").ToString())
        ' Deleting by jump removes both of its question rows and reports 2.
        Assert.Equal(2, fo.EliminarSaltoCondicionalPregunta(f, s, q2, ord))
        Assert.Equal(0, fo.GetPreguntasSaltoCondicional(f, s, q2, ord).Rows.Count)
    End Sub

    <Fact>
    Public Sub F6_Calculations()
        Dim f = NewForm(NewProject()), s = NewSection(f)
        Dim q1 = NewQuestion(f, s, "P1"), q2 = NewQuestion(f, s, "P2"), q3 = NewQuestion(f, s, "P3")
        ' An ordinary jump that names q1 comes first, so the calculation gets IdOrden 2.
        ' GetCalculo must return only the row without a destination.
        fo.InsertarSaltoCondicional(f, s, q3, "P3>10", q1, 0)
        Dim ord = CInt(fo.InsertarSaltoCondicional(f, s, q3, "P1+P2", "", 0).Rows(0)("IdOrden"))
        ' -1, -1, -1 and an empty form mark questions of the same form; Rules_ConditionalJumps
        ' checks that they are stored as NULL.
        Assert.Equal(1, fo.InsertarSaltoCondicionalPregunta(f, s, q3, ord, q1, "P1", -1, -1, -1, ""))
        Assert.Equal(1, fo.InsertarSaltoCondicionalPregunta(f, s, q3, ord, q2, "P2", -1, -1, -1, ""))
        Dim c = fo.GetCalculo(f, s, q3)
        Assert.Equal(1, c.Rows.Count)
        Assert.Equal("P1+P2", c.Rows(0)("Expresion").ToString())
        Assert.Equal(2, fo.GetPreguntasCalculo(f, s, q3, ord).Rows.Count)
        Assert.Equal(3, fo.GetListaDePreguntasF(f).Rows.Count)
        Assert.Equal(3, fo.GetNroPreguntaOtroF(q3))
    End Sub

    <Fact>
    Public Sub F7_StatusTexts()
        Dim p = NewVisit(), a = NewForm(p), b = NewForm(p)
        ' Texts are kept per project, group, visit and form. Inserting again for form a replaces
        ' Pendiente with Revisado, so only two rows remain.
        Assert.Equal(1, fo.InsertarTextoEstadoCRF(p, 1, 1, a, "Pendiente"))
        Assert.Equal(1, fo.InsertarTextoEstadoCRF(p, 1, 1, b, "Completo"))
        Assert.Equal(1, fo.InsertarTextoEstadoCRF(p, 1, 1, a, "Revisado"))
        ' Visit 2 was never created, so the insert is refused with -1.
        Assert.Equal(-1, fo.InsertarTextoEstadoCRF(p, 1, 2, a, "Sin visita"))
        Dim t = fo.GetTextoEstadoCRF(p, 1, 1)
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal(1, t.Select("Texto = 'Revisado'").Length)
        Assert.Equal(0, t.Select("Texto = 'Pendiente'").Length)
    End Sub

    <Fact>
    Public Sub F8_Routes()
        Dim p = NewVisit(), site = NewSite()
        Dim u = NewUser(site).Code
        Assert.Equal(1, New CDUsuario().AsignarServicio(u, 1))
        Dim a = NewForm(p), b = NewForm(p, 2), c = NewForm(p)
        Assert.Equal(1, fo.InsertarRutaFormato(p, 1, 1, site, 1, a, u))
        Assert.Equal(1, fo.InsertarRutaFormato(p, 1, 1, site, 1, b, u))
        ' a and b are routed under 1 and c under 2. GetRutaFormato for 1 then gives two forms, and
        ' GetRutaFormatoExc for 1 gives only c.
        Assert.Equal(1, fo.InsertarRutaFormato(p, 1, 1, site, 2, c, u))
        Assert.Equal(2, fo.GetRutaFormato(p, 1, 1, site, 1).Rows.Count)
        Dim exc = fo.GetRutaFormatoExc(p, 1, 1, site, 1)
        Assert.Equal(1, exc.Rows.Count)
        Assert.Equal(c, exc.Rows(0)("IdFormato").ToString())
        Dim ptid = Fresh.Text("PT"), h = NewHeader(ptid, "2024-03-05", a, site, p)
        Dim t = fo.GetFormatoProyectoVisita(site, p, 1, ptid, 1, 1, u)
        Assert.Equal(1, t.Rows.Count)
        ' The header made for form a under this ptid must be joined into the result as IdCabecera.
        Assert.Equal(h, CInt(t.Rows(0)("IdCabecera")))
        Assert.Equal(2, fo.GetFormatoProyectoVisita(site, p, 2, ptid, 1, 1, u).Rows.Count)
        Assert.Equal(1, fo.EliminarRutaFormato(p, 1, 1, site, 1, b))
        Assert.Equal(1, fo.GetRutaFormato(p, 1, 1, site, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub F9_Records()
        Dim p = NewProject(), site = NewSite(), f = NewForm(p)
        Dim nemo = fo.GetFormatoUnico(f).Rows(0)("Nemotecnico").ToString()
        Dim a = Fresh.Text("PT"), b = Fresh.Text("PT")
        Dim h1 = NewHeader(a, "2024-03-05", f, site, p), h2 = NewHeader(b, "2024-04-10", f, site, p)
        Assert.Equal(1, fo.ListarRegistroxFormatoxFechas(nemo, #3/1/2024#, #3/31/2024#, "").Rows.Count)
        ' The header dated 2024-04-10 is counted when the end date is 4/10/2024, so the end of the
        ' range is inclusive.
        Assert.Equal(2, fo.ListarRegistroxFormatoxFechas(nemo, #3/1/2024#, #4/10/2024#, "").Rows.Count)
        ' An empty ptid means no ptid filter; b's ptid narrows the result to h2.
        Dim t = fo.ListarRegistroxFormatoxFechas(nemo, #3/1/2024#, #4/10/2024#, b)
        Assert.Equal(h2, CInt(t.Rows(0)("IdCabecera")))
        ' The first record date is that of the earliest header, 2024-03-05.
        Assert.Equal(#3/5/2024#, CDate(fo.ObtenerPrimeraFechaReg(nemo).Rows(0)(0)))
        Assert.Equal(1, fo.ActualizarEstadoExportacion(h1))
        t = fo.ListarRegistroxFormatoxFechas(nemo, #3/1/2024#, #3/31/2024#, a)
        Assert.Equal(1, CInt(t.Rows(0)("EstadoExportacion")))
        ' A second header for ptid b makes EliminarCabeceraPTID(h2) delete both of that ptid's
        ' headers (2). Then EliminarCabecera(h2) finds nothing and returns 0.
        NewHeader(b, "2024-05-02", f, site, p)
        Assert.Equal(2, fo.EliminarCabeceraPTID(h2))
        Assert.Equal(0, fo.EliminarCabecera(h2))
        Assert.Equal(1, fo.EliminarCabecera(h1))
        Assert.Equal(0, fo.ListarRegistroxFormatoxFechas(nemo, #1/1/2024#, #12/31/2024#, "").Rows.Count)
    End Sub

    <Fact>
    Public Sub F10_CrossForm()
        ' t has type 03 and v the default 01. GetIdFormatoTransversal with 3 must find t, and with
        ' 1 must find v.
        Dim p = NewProject(), site = NewSite(), t = NewForm(p, 0, "03"), v = NewForm(p)
        Dim q = NewQuestion(t, NewSection(t), "P1"), et As New CDEtiqueta()
        Dim e = et.InsertarEtiqueta(q, "SN", "Si/No", "1").Rows(0)("IdEtiqueta").ToString()
        Assert.Equal(1, et.InsertarOpcion(e, "1", "Si", 1))
        Assert.Equal(1, et.InsertarOpcion(e, "2", "No", 2))
        Dim l = fo.GetEtiquetasTransversal(t)
        Assert.Equal(2, l.Rows.Count)
        Assert.Equal("Si", l.Rows(0)("Glosa").ToString())
        Dim ptid = Fresh.Text("PT")
        Dim dated = NewHeader(ptid, "2024-03-05", t, site, p)
        ' A header with an empty date for the same ptid and form must not be picked; the result is
        ' still the dated header.
        NewHeader(ptid, "", t, site, p)
        NewHeader(ptid, "2024-03-06", v, site, p)
        Dim r = fo.GetIdFormatoTransversal(ptid, 3)
        Assert.Equal(1, r.Rows.Count)
        Assert.Equal(t, r.Rows(0)("IdFormato").ToString())
        Assert.Equal(dated, CInt(r.Rows(0)("IdCabecera")))
        Assert.Equal(v, fo.GetIdFormatoTransversal(ptid, 1).Rows(0)("IdFormato").ToString())
    End Sub

    <Fact>
    Public Sub F11_Validations()
        Dim f = NewForm(NewProject()), re As New CDRespuesta()
        Assert.Equal(1, re.InsertarValidacionF(f, "P1", 1, 1, "P1>0", "Debe ser positivo"))
        Assert.Equal(1, re.InsertarValidacionF(f, "P2", 1, 1, "P2<9", "Muy alto"))
        ' The third argument is what GetValidacionFormato filters on. With 1 it finds P1 and P2,
        ' and with 2 it finds only the second P1 rule.
        Assert.Equal(1, re.InsertarValidacionF(f, "P1", 2, 1, "P1<>''", "Falta"))
        Assert.Equal(2, fo.GetValidacionFormato(f, 1).Rows.Count)
        ' Deleting P1 under 1 leaves P1's rule under 2 untouched.
        Assert.Equal(1, fo.EliminarValidacionFormato(f, "P1", 1))
        Dim t = fo.GetValidacionFormato(f, 1)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal("P2", t.Rows(0)("Control").ToString())
        Assert.Equal(1, fo.GetValidacionFormato(f, 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub Rules_ConditionalJumps()
        Dim f = NewForm(NewProject()), s = NewSection(f)
        Dim q1 = NewQuestion(f, s, "P1"), q2 = NewQuestion(f, s, "P2")
        Assert.Equal(1, CInt(fo.InsertarSaltoCondicional(f, s, q2, "P1=1", "", 1).Rows(0)("IdOrden")))
        Assert.Equal(2, CInt(fo.InsertarSaltoCondicional(f, s, q2, "P1=2", q1, 0).Rows(0)("IdOrden")))
        Assert.Equal(1, fo.InsertarSaltoCondicionalPregunta(f, s, q2, 2, q1, "P1", -1, -1, -1, ""))
        Dim r = fo.GetPreguntasSaltoCondicional(f, s, q2, 2).Rows(0)
        ' Origin fields passed as -1 or an empty string come back as DBNull.
        For Each c In {"Proyecto", "GrupoEtapaOrigen", "EtapaOrigen", "IdFormatoOrigen"}
            Assert.True(IsDBNull(r(c)), c)
        Next
        Dim v = fo.GetVariablesTexto(f, s)
        ' Both questions of the section are listed as variables, P1 first.
        Assert.Equal(2, v.Rows.Count)
        Assert.Equal("P1", v.Rows(0)("Nemotecnico").ToString())
    End Sub

    <Fact>
    Public Sub Rules_FormWithRecordsIsKept()
        Dim p = NewProject(), f = NewForm(p)
        NewHeader(Fresh.Text("PT"), "2024-03-05", f, NewSite(), p)
        ' A form that already has a header is kept: Resultado is 0 and Registros gives the number
        ' of headers found, here 1.
        Dim r = fo.EliminarFormato(f).Rows(0)
        Assert.Equal(0, CInt(r("Resultado")))
        Assert.Equal(1, CInt(r("Registros")))
        Assert.Equal(1, fo.GetFormatoUnico(f).Rows.Count)
    End Sub
End Class
