''' <summary>
''' Tests CDPregunta's question handling, using fixtures built through the data classes themselves.
''' Formulario makes a project with one form and its sections and returns their ids. Pregunta adds a
''' question and finds its id by glosa, and Opciones hangs a numbered option label on a question.
''' The tests read rows back to check several things: ordering within sections and forms, copying a
''' question with its options, section edits and deletes, the sex lookup across answer headers, and
''' how EditarPregunta treats empty or non-numeric numbers.
''' </summary>
Public Class CDPreguntaTests
    Private ReadOnly P As New CDPregunta()

    ' A new project with one form of n sections: {CodigoProyecto, IdFormato, IdSeccion 1, ...}.
    Friend Shared Function Formulario(Optional n As Integer = 1) As String()
        Dim proy = NewProject()
        Dim f As New CDFormato()
        Assert.Equal(1, f.InsertarFormato("NF", Fresh.Text("F"), "", "", "", "01", "es", proy, 0, "u", "1"))
        ' The project is new and holds only this form, so row 0 is the one just inserted.
        Dim idf = f.GetFormatos(proy).Rows(0)("IdFormato").ToString()
        For i = 1 To n
            Assert.Equal(1, f.InsertarSeccion(idf, "S" & i, "", i))
        Next
        Dim r As New List(Of String) From {proy.ToString(), idf}
        ' Section ids are appended in the order GetSeccionPorFormato returns them. Formulario(2)
        ' gives {proy, idf, S1, S2}, and Q4 relies on S1 listing before S2.
        For Each s As DataRow In f.GetSeccionPorFormato(idf).Rows
            r.Add(s("IdSeccion").ToString())
        Next
        Return r.ToArray()
    End Function

    Friend Shared Function Pregunta(idf As String, ids As String, glosa As String, Optional nemo As String = "N",
                                    Optional combo As Integer? = Nothing) As String
        Dim p As New CDPregunta()
        ' The "10" is read back as Longitud and combo as IdCombo, as Q1 checks.
        Assert.Equal(1, p.InsertarPregunta(idf, ids, nemo, glosa, "", 0, "TX", 1, "10", "2", "", "u", "", 0, "1", "9", "1", "", combo))
        ' The new id is found by glosa, so glosas within one section must differ. The first match
        ' wins, and no match throws.
        For Each r As DataRow In p.GetPreguntasPorSeccion(idf, ids).Rows
            If r("Glosa").ToString() = glosa Then Return r("IdPregunta").ToString()
        Next
        Throw New Exception("question not found")
    End Function

    Friend Shared Function Opciones(idq As String, ParamArray glosas As String()) As String
        Dim e As New CDEtiqueta()
        Dim ide = e.InsertarEtiqueta(idq, "L", Fresh.Text("Etq"), "u").Rows(0)("IdEtiqueta").ToString()
        For i = 0 To glosas.Length - 1
            ' Options are numbered from 1 with a matching order. Opciones(q, "Sí", "No") writes
            ' 1/Sí/1 and 2/No/2 under one new label, and its id is returned.
            Assert.Equal(1, e.InsertarOpcion(ide, (i + 1).ToString(), glosas(i), i + 1))
        Next
        Return ide
    End Function

    <Fact>
    Public Sub Q1_Questions()
        Dim fm = Formulario()
        ' A form with no questions gives -1. Once three exist, it gives TALLA, the third inserted,
        ' even after the first is renamed.
        Assert.Equal("-1", P.ObtenerNemotecnico(fm(1)))
        Dim texto = Fresh.Text("Peso")
        Dim a = Pregunta(fm(1), fm(2), texto & " al nacer", "PESO1")
        Dim b = Pregunta(fm(1), fm(2), texto & " actual", "PESO2", 1)
        Pregunta(fm(1), fm(2), "Talla", "TALLA")
        ' Within this project, the lower-cased text matches both Peso questions but not Talla.
        Assert.Equal(2, P.GetPreguntas(texto.ToLower(), CInt(fm(0))).Rows.Count)
        Dim q = P.GetPregunta(b).Rows(0)
        ' Orden counts up from 1 in insertion order within the section, so b is 2.
        Assert.Equal(2, CInt(q("Orden")))
        Assert.Equal(1, CInt(q("IdCombo")))
        Assert.Equal(10, CInt(q("Longitud")))
        Assert.Equal(1, P.EditarPregunta(a, "PESO0", "Nueva", "", 1, "NU", "5", "1", "", "u", 0, 2, "0", "99", "1", "", Nothing))
        q = P.GetPregunta(a).Rows(0)
        Assert.Equal("Nueva", q("Glosa").ToString())
        Assert.Equal(99, CInt(q("Maximo")))
        Assert.Equal("TALLA", P.ObtenerNemotecnico(fm(1)))
        Assert.Contains(P.GetOpcionRespuesta().Rows.Cast(Of DataRow)(), Function(r) r("OpcRpta").ToString() = "RU")
    End Sub

    <Fact>
    Public Sub Q2_CopyQuestion()
        Dim org = Formulario()
        Dim dst = Formulario()
        Dim q = Pregunta(org(1), org(2), "Fuma")
        Opciones(q, "Sí", "No")
        Pregunta(dst(1), dst(2), "Primera")
        ' 4 is the expected return for a question with one label of two options. The copy goes
        ' after Primera with Orden 2 and gets its own two options, while the source keeps its
        ' options.
        Assert.Equal(4, P.CopiarPregunta(q, dst(1), dst(2), "u"))
        Dim rows = P.GetPreguntasPorSeccion(dst(1), dst(2)).Rows
        Assert.Equal(2, rows.Count)
        Assert.Equal("Fuma", rows(1)("Glosa").ToString())
        Assert.Equal(2, CInt(rows(1)("Orden")))
        Assert.Equal(2, New CDEtiqueta().GetOpcionesPregunta(rows(1)("IdPregunta").ToString()).Rows.Count)
        Assert.Equal(2, New CDEtiqueta().GetOpcionesPregunta(q).Rows.Count)
    End Sub

    <Fact>
    Public Sub Q3_SectionQuestions()
        Dim fm = Formulario()
        Dim a = Pregunta(fm(1), fm(2), "A")
        Dim b = Pregunta(fm(1), fm(2), "B")
        Dim c = Pregunta(fm(1), fm(2), "C")
        Opciones(c, "Uno")
        ' Order 0 puts c ahead of a in the section listing.
        Assert.Equal(1, P.EditarPreguntaSeccion(fm(1), fm(2), c, 0))
        Assert.Equal(1, P.EliminarPreguntaSeccion(fm(1), fm(2), b))
        ' Deleting a question already gone from the section returns 0 rather than failing.
        Assert.Equal(0, P.EliminarPreguntaSeccion(fm(1), fm(2), b))
        Dim rows = P.GetPreguntasPorSeccion(fm(1), fm(2)).Rows
        Assert.Equal({"C", "A"}, rows.Cast(Of DataRow)().Select(Function(r) r("Glosa").ToString()))
        Dim adm = P.GetPreguntasPorSeccionAdmin(New Guid(fm(1)), New Guid(fm(2))).Rows
        Assert.Equal(2, adm.Count)
        Assert.Equal(c, adm(0)("IdPregunta").ToString())
        ' IdEtiqueta is filled only for the question that was given a label.
        Assert.False(IsDBNull(adm(0)("IdEtiqueta")))
        Assert.True(IsDBNull(adm(1)("IdEtiqueta")))
    End Sub

    <Fact>
    Public Sub Q4_FormQuestions()
        Dim fm = Formulario(2)
        Dim b = Pregunta(fm(1), fm(3), "En S2")
        Pregunta(fm(1), fm(2), "En S1")
        Opciones(b, "Sí", "No")
        Dim todas = P.GetTodasPreguntasPorFormato(New Guid(fm(1))).Rows
        ' The listing follows section order, not insertion order, even though the S2 question was
        ' inserted first.
        Assert.Equal({"En S1", "En S2"}, todas.Cast(Of DataRow)().Select(Function(r) r("Glosa").ToString()))
        Dim x = P.GetTodasPreguntasxFormato(New Guid(fm(1))).Rows
        Assert.Equal(3, x.Count)
        ' There is one row per question and option. A question with no options still gives one
        ' row, whose IdValor is DBNull and reads as an empty string.
        Assert.Equal({"", "1", "2"}, x.Cast(Of DataRow)().Select(Function(r) r("IdValor").ToString()))
    End Sub

    <Fact>
    Public Sub Q5_SexFromForms()
        Dim fm = Formulario()
        Dim proy = CInt(fm(0))
        Dim sexo = Pregunta(fm(1), fm(2), "Sexo del participante", "SEXO", 1)
        Dim edad = Pregunta(fm(1), fm(2), "Edad", "EDAD")
        Dim l As New CDLocal()
        Dim nombre = Fresh.Text("L")
        Assert.Equal(1, l.InsertarLocal(1, "Sede", nombre))
        Dim local = CInt(l.ListarSede(1).Rows.Cast(Of DataRow)().First(Function(x) x("DescripcionCorta").ToString() = nombre)("CodigoLocal"))
        Dim r As New CDRespuesta()
        Dim ptid = Fresh.Text("PT")
        ' Two headers for one participant: c1, dated March, answers sex 2, and c2, dated January,
        ' answers 1.
        Dim c1 = r.InsertarCabecera(ptid, "2024-03-01", 1, 1, "X", fm(1), local, proy, "u", 1, 1)
        Dim c2 = r.InsertarCabecera(ptid, "2024-01-01", 1, 1, "X", fm(1), local, proy, "u", 1, 1)
        Assert.Equal(1, r.InsertarDetalle(c1, fm(1), fm(2), sexo, "2"))
        Assert.Equal(1, r.InsertarDetalle(c1, fm(1), fm(2), edad, "40"))
        Assert.Equal(1, r.InsertarDetalle(c2, fm(1), fm(2), sexo, "1"))
        Dim g = P.GetGenero(ptid, proy)
        ' Only one row comes back although both headers answer SEXO, and its value is c1's.
        Assert.Equal(1, g.Rows.Count)
        Assert.Equal("2", g.Rows(0)("Sexo").ToString())
        Assert.Equal(0, P.GetGenero(ptid, proy + 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub EditarPregunta_EmptyNumbersAreZero_BadNumbersRefused()
        Dim fm = Formulario()
        Dim q = Pregunta(fm(1), fm(2), "Peso")
        ' Empty numeric strings are written as 0 in all five numeric columns.
        Assert.Equal(1, P.EditarPregunta(q, "N", "Peso", "", 0, "NU", "", "", "", "u", 0, 1, "", "", "", "", Nothing))
        Dim row = P.GetPregunta(q).Rows(0)
        For Each col In {"Longitud", "Decimales", "Minimo", "Maximo", "Steps"}
            Assert.Equal(0, CInt(row(col)))
        Next
        ' A non-numeric number makes the call return -1 and write nothing, so Glosa stays Peso.
        Assert.Equal(-1, P.EditarPregunta(q, "N", "Otra", "", 0, "NU", "abc", "", "", "u", 0, 1, "", "", "", "", Nothing))
        Assert.Equal("Peso", P.GetPregunta(q).Rows(0)("Glosa").ToString())
    End Sub
End Class
