''' <summary>
''' xUnit tests that run CDEtiqueta against the live database, covering labels on questions, a
''' label's options, control rows per option value and hidden-question rules. Each test builds its
''' own formulario and questions through CDPreguntaTests helpers and Fresh.Text, so its assertions
''' only count rows it made itself. The checks rely on the data-layer methods reporting affected
''' rows: 1 for one row changed, 0 when nothing matched and -1 when an insert was refused as a
''' duplicate.
''' </summary>
Public Class CDEtiquetaTests
    Private ReadOnly E As New CDEtiqueta()

    ''' <summary>
    ''' Adds a question to the given formulario, or to a new one, by passing fm(1), fm(2) and a
    ''' fresh text to CDPreguntaTests.Pregunta; it returns the question id as a string.
    ''' </summary>
    Private Shared Function Pregunta(Optional fm As String() = Nothing) As String
        fm = If(fm, CDPreguntaTests.Formulario())
        Return CDPreguntaTests.Pregunta(fm(1), fm(2), Fresh.Text("Q"))
    End Function

    <Fact>
    Public Sub E1_Labels()
        Dim fm = CDPreguntaTests.Formulario()
        Dim a = Pregunta(fm)
        ' Both questions share one formulario so that the GetEtiquetas filter on CInt(fm(0)) finds
        ' both labels, while fm(0)+1 must find none.
        Dim b = Pregunta(fm)
        Dim texto = Fresh.Text("Lbl")
        Dim nueva = E.InsertarEtiqueta(a, "LA", texto & " A", "u")
        Assert.Equal(1, nueva.Rows.Count)
        Dim ida = nueva.Rows(0)("IdEtiqueta").ToString()
        Assert.Equal(a, nueva.Rows(0)("IdPregunta").ToString())
        E.InsertarEtiqueta(b, "LB", texto & " B", "u")
        ' The shared fresh texto is the search text, so the count of 2 depends on no other label
        ' containing it.
        Assert.Equal(2, E.GetEtiquetas(texto, CInt(fm(0))).Rows.Count)
        Assert.Equal(0, E.GetEtiquetas(texto, CInt(fm(0)) + 1).Rows.Count)
        Assert.Equal(1, E.EditarEtiqueta(ida, "Cambiada"))
        Assert.Equal("Cambiada", E.GetEtiquetaUnica(ida).Rows(0)("Descripcion").ToString())
        ' Only label B was attached to question b, so a single row here shows labels are filtered
        ' per question.
        Dim dePregunta = E.GetEtiquetaPregunta(New Guid(b)).Rows
        Assert.Equal(1, dePregunta.Count)
        Assert.Equal(texto & " B", dePregunta(0)("Descripcion").ToString())
    End Sub

    <Fact>
    Public Sub E2_Options()
        Dim q = Pregunta()
        Dim ide = CDPreguntaTests.Opciones(q, "Sí", "No", "No sabe")
        ' Value 1 was already created by Opciones, so a second option with that value must be
        ' refused with -1, not added or thrown.
        Assert.Equal(-1, E.InsertarOpcion(ide, "1", "Otra vez", 9))
        Assert.Equal(1, E.EditarOpcion(ide, "1", "Sí, siempre", 4))
        Assert.Equal(1, E.EliminarOpcion(ide, "2"))
        ' Deleting the same value again matches no row and reports 0.
        Assert.Equal(0, E.EliminarOpcion(ide, "2"))
        Dim rows = E.GetOpciones(New Guid(ide)).Rows
        ' Option 3 is expected before option 1 once option 1's order was set to 4, so the listing
        ' must follow the order value rather than IdValor.
        Assert.Equal({"3", "1"}, rows.Cast(Of DataRow)().Select(Function(r) r("IdValor").ToString()))
        Assert.Equal("Sí, siempre", rows(1)("Glosa").ToString())
        ' GetOpcionesPregunta reaches the same two remaining options starting from the question
        ' rather than the label.
        Assert.Equal(2, E.GetOpcionesPregunta(q).Rows.Count)
    End Sub

    <Fact>
    Public Sub E3_Controls()
        Dim ide = CDPreguntaTests.Opciones(Pregunta(), "Otro")
        Assert.Equal(1, E.InsertarControles(ide, "1", 5, 2, "HAB", 0, 0, 1, "ValidarFecha", "Cuál", 1))
        Assert.Equal(1, E.InsertarControles(ide, "1", 1, 1, "NIN", 20, 0, 1, "ValidarNumero", "Nota", 0))
        Dim rows = E.getControles(ide, "1").Rows
        Assert.Equal(2, rows.Count)
        ' rows(1) is the control inserted first, with id 5, so the list must be ordered by
        ' IdControl rather than by insertion.
        Assert.Equal(5, CInt(rows(1)("IdControl")))
        Assert.Equal("ValidarFecha", rows(1)("Script").ToString())
        ' Needs lookup data already in the database: combo 1 described as Sexo and a script named
        ' ValidarFecha.
        Assert.Contains(E.GetCombo().Rows.Cast(Of DataRow)(), Function(r) r("IdCombo") = 1 AndAlso r("Descripcion") = "Sexo")
        Assert.Contains(E.GetScripts().Rows.Cast(Of DataRow)(), Function(r) r("Nombre") = "ValidarFecha")
        ' Deleting by label and value removes both controls in one call, so the count is 2.
        Assert.Equal(2, E.EliminarControles(ide, "1"))
        Assert.Equal(0, E.getControles(ide, "1").Rows.Count)
    End Sub

    <Fact>
    Public Sub E4_HiddenQuestionRules()
        Dim fm = CDPreguntaTests.Formulario()
        Dim q = Pregunta(fm)
        CDPreguntaTests.Opciones(q, "Sí", "No")
        Dim f = New Guid(fm(1)), s = New Guid(fm(2)), p = New Guid(q)
        Assert.Equal(1, E.InsertarPreguntaOculta(f, s, p, "1", "OcultarPregunta"))
        Assert.Equal(1, E.InsertarPreguntaOculta(f, s, p, "2", "OcultarPregunta"))
        ' Repeating the rule for value 2 is refused with -1.
        Assert.Equal(-1, E.InsertarPreguntaOculta(f, s, p, "2", "OcultarPregunta"))
        Assert.Equal(1, E.EliminarPreguntaOculta(f, s, p, "1"))
        Assert.Equal(0, E.EliminarPreguntaOculta(f, s, p, "1"))
        Dim rows = E.GetOpcionesPreguntaOculta(f, s, p).Rows
        Assert.Equal(1, rows.Count)
        ' After the rule for value 1 is removed, only option 2 is left, returned with its Glosa
        ' and the rule's script.
        Assert.Equal("No", rows(0)("Glosa").ToString())
        Assert.Equal("OcultarPregunta", rows(0)("Script").ToString())
    End Sub

    <Fact>
    Public Sub InsertarControles_ZeroAndEmptyStoredAsNull()
        Dim ide = CDPreguntaTests.Opciones(Pregunta(), "Otro")
        Assert.Equal(1, E.InsertarControles(ide, "1", 1, 1, "NIN", 20, 0, 0, "", "", 0))
        Dim row = E.getControles(ide, "1").Rows(0)
        For Each col In {"IdCombo", "Script", "Label"}
            ' The column name is the assertion message, so a failure names the column that was not
            ' null.
            Assert.True(IsDBNull(row(col)), col)
        Next
    End Sub
End Class
