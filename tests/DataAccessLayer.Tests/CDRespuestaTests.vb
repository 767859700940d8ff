' A project, a site and a form with one section of n questions (P1..Pn), made through the classes.
Friend Class RespuestaRig
    ''' <summary>
    ''' Each rig makes its own project and site. P holds the question ids in listing order, so P(0)
    ''' is question P1.
    ''' </summary>
    Public Proy As Integer = NewProject(), Loc As Integer = NewSite(), F As String, S As String, P As New List(Of String)

    Public Sub New(n As Integer, Optional tipo As String = "01", Optional combo As Integer? = Nothing)
        Dim fo As New CDFormato(), pr As New CDPregunta()
        fo.InsertarFormato("F", "T", "", "", "", tipo, "es", Proy, 0, "u", "1")
        F = fo.GetFormatos(Proy).Rows(0)("IdFormato").ToString()
        fo.InsertarSeccion(F, "S", "", 1)
        S = fo.GetSeccionPorFormato(F).Rows(0)("IdSeccion").ToString()
        For i = 1 To n
            ' With a combo, the questions are CB on that combo; without one they are RU with no
            ' combo.
            pr.InsertarPregunta(F, S, "P" & i, "G", "", 0, If(combo.HasValue, "CB", "RU"), 1, "", "", "", "u", "", 0, "", "", "", "", combo)
        Next
        ' R5 relies on this order, since it expects P(1) to be the section's second question.
        For Each r As DataRow In pr.GetPreguntasPorSeccion(F, S).Rows : P.Add(r("IdPregunta").ToString()) : Next
    End Sub

    ''' <summary>
    ''' Defaults to visit 1, the day-first date 15 March 2024, and completo 1. Returns the header
    ''' id, or -1 when the header is refused.
    ''' </summary>
    Public Function Cab(ptid As String, Optional visita As Integer = 1, Optional fecha As String = "15/03/2024", Optional completo As Integer = 1) As Integer
        Return New CDRespuesta().InsertarCabecera(ptid, fecha, 1, visita, "N", F, Loc, Proy, "u", 1, completo)
    End Function

    Public Sub Resp(h As Integer, i As Integer, v As String)
        ' The insert's return value is not checked here.
        Call New CDRespuesta().InsertarDetalle(h, F, S, P(i), v)
    End Sub
End Class

Public Class CDRespuestaTests
    Private ReadOnly R As New CDRespuesta()

    <Fact>
    Public Sub R1_Headers()
        Dim x As New RespuestaRig(1), a = Fresh.Text("A"), b = Fresh.Text("B"), pj As New CDProyecto()
        pj.InsertarPTID(x.Loc, x.Proy, a) : pj.InsertarPTID(x.Loc, x.Proy, b)
        Dim h1 = x.Cab(a), h2 = x.Cab(a, 2)
        ' Header ids grow with each insert.
        Assert.True(h1 > 0 AndAlso h2 > h1)
        Assert.Equal(1, R.ActualizarCabecera(h1, a, "16/03/2024", 1, 1, "M", x.F, x.Loc, x.Proy, "v"))
        Dim d = R.GetDuplicadoPTID(a, x.Proy, x.Loc)
        Assert.Equal(2, d.Rows.Count)
        Assert.Equal(New DateTime(2024, 3, 16), CDate(d.Select("IdCabecera = " & h1)(0)("FechaVisita")))
        Assert.Equal(2, R.GetLogFormatoVisita(x.F, a, x.Proy, 1, 1).Rows.Count)
        ' a is used by headers, so only b stays free.
        Dim libres = R.GetListarIdsLibres(x.Loc, x.Proy)
        Assert.Equal(1, libres.Rows.Count)
        Assert.Equal(b, CStr(libres.Rows(0)("Numero")))
    End Sub

    <Fact>
    Public Sub R1_RefusedHeaderReturnsMinusOneAndLeavesNothing()
        Dim x As New RespuestaRig(1), a = Fresh.Text("A")
        ' 31/02/2024 is not a real date, so the header is refused.
        Assert.Equal(-1, x.Cab(a, 1, "31/02/2024"))
        ' A form id that does not exist is refused as well.
        Assert.Equal(-1, R.InsertarCabecera(a, "15/03/2024", 1, 1, "N", Guid.NewGuid().ToString(), x.Loc, x.Proy, "u", 1, 1))
        ' Neither refused call leaves a header or a log row behind.
        Assert.Equal(0, R.GetDuplicadoPTID(a, x.Proy, x.Loc).Rows.Count)
        Assert.Equal(0, R.GetLogFormatoVisita(x.F, a, x.Proy, 1, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub R1_UsedCodeLeavesFreeListAndComesBackWhenHeaderDeleted()
        Dim x As New RespuestaRig(1), a = Fresh.Text("A")
        Call New CDProyecto().InsertarPTID(x.Loc, x.Proy, a)
        Dim h = x.Cab(a)
        Assert.Equal(0, R.GetListarIdsLibres(x.Loc, x.Proy).Rows.Count)
        Assert.Equal(1, New CDFormato().EliminarCabecera(h))
        ' Deleting the header through CDFormato puts a back on the free list.
        Assert.Equal(a, CStr(R.GetListarIdsLibres(x.Loc, x.Proy).Rows(0)("Numero")))
    End Sub

    <Fact>
    Public Sub R2_Answers()
        Dim x As New RespuestaRig(2), h = x.Cab(Fresh.Text("A"))
        Assert.Equal(1, R.InsertarDetalle(h, x.F, x.S, x.P(0), "12"))
        Assert.Equal(1, R.InsertarDetalle(h, x.F, x.S, x.P(1), "34"))
        Assert.Equal("34", CStr(R.GetRespuesta(h, x.F, x.S, x.P(1)).Rows(0)("Valor")))
        ' Returns the number of detail rows removed for the header: here, both answers.
        Assert.Equal(2, R.EliminarDetalle(h))
        Assert.Equal(0, R.GetRespuesta(h, x.F, x.S, x.P(0)).Rows.Count)
    End Sub

    <Fact>
    Public Sub R2_EmptyAndNothingAnswersStoredAsNull()
        Dim x As New RespuestaRig(2), h = x.Cab(Fresh.Text("A"))
        ' An empty string and Nothing are both stored as DBNull, as the loop below checks.
        Assert.Equal(1, R.InsertarDetalle(h, x.F, x.S, x.P(0), ""))
        Assert.Equal(1, R.InsertarDetalle(h, x.F, x.S, x.P(1), Nothing))
        For Each p In x.P
            Assert.True(IsDBNull(R.GetRespuesta(h, x.F, x.S, p).Rows(0)("Valor")))
        Next
    End Sub

    <Fact>
    Public Sub R3_AnswerValues()
        Dim x As New RespuestaRig(1), h = x.Cab(Fresh.Text("A"))
        Assert.Equal(1, R.InsertarDetalleValor(h, x.F, x.S, x.P(0), "1", "1"))
        Assert.Equal(1, R.InsertarDetalleValor(h, x.F, x.S, x.P(0), "2", "2"))
        ' Picks the value-2 row by its value and order and sets its comment.
        Assert.Equal(1, R.ActualizarDetalleValor(h, x.F, x.S, x.P(0), "2", 2, "otro"))
        Dim t = R.GetRespuestaValor(h, x.F, x.S, x.P(0))
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal("otro", CStr(t.Rows(1)("Comentario")))
        ' Removes every value row of the header, so the count is 2.
        Assert.Equal(2, R.EliminarDetalleValor(h))
        Assert.Equal(0, R.GetRespuestaValor(h, x.F, x.S, x.P(0)).Rows.Count)
    End Sub

    <Fact>
    Public Sub R4_ValidationRules()
        Dim x As New RespuestaRig(2)
        ' Rules are keyed by form, control mnemonic and the third argument. Editing P1 under the
        ' same key replaces its fourth argument, expression and message.
        Assert.Equal(1, R.InsertarValidacionF(x.F, "P1", 1, 1, "P1 > 0", "m1"))
        Assert.Equal(1, R.InsertarValidacionF(x.F, "P2", 1, 1, "P2 > P1", "m2"))
        Assert.Equal(1, R.EditarValidacionF(x.F, "P1", 1, 2, "P1 > 5", "m1b"))
        Dim v = R.GetValidacionF(x.F, 1)
        Assert.Equal(2, v.Rows.Count)
        Assert.Equal("m1b", CStr(v.Select("Control = 'P1'")(0)("Mensaje")))
        ' Records the controls that rule P2 reads, one row each.
        Assert.Equal(1, R.InsertarValidacionFControl(x.F, "P2", 1, "P1"))
        Assert.Equal(1, R.InsertarValidacionFControl(x.F, "P2", 1, "P2"))
        Assert.Equal(2, R.GetValidacionFControl(x.F, "P2", 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub R5_RulesComparingAnswers()
        Dim x As New RespuestaRig(3), a = Fresh.Text("A")
        Dim h = x.Cab(a)
        x.Resp(h, 1, "7")
        R.InsertarDetalleValor(h, x.F, x.S, x.P(2), "1", "1")
        R.ActualizarDetalleValor(h, x.F, x.S, x.P(2), "1", 1, "txt")
        R.InsertarValidacionF(x.F, "P1", 1, 1, "P1 > P2", "m")
        ' Links rule P1 to the answer given to question x.P(1), then to the value-1 row of
        ' question x.P(2).
        Assert.Equal(1, R.InsertarValidacionFRespuesta(x.F, "P1", 1, "P2", x.F, x.S, x.P(1), 1, 1))
        Assert.Equal(1, R.InsertarValidacionFRespuestaValor(x.F, "P1", 1, "P3", x.F, x.S, x.P(2), "1", 1, Nothing, Nothing))
        ' Reading the rule for participant a brings back the answer 7 stored by Resp and the
        ' comment txt on the value row.
        Assert.Equal("7", CStr(R.GetValidacionFRespuesta(x.F, "P1", 1, a, x.Proy).Rows(0)("Valor")))
        Assert.Equal("txt", CStr(R.GetValidacionFRespuestaValor(x.F, "P1", 1, a, x.Proy).Rows(0)("Comentario")))
        Assert.Equal(1, R.GetValidacionRespuestaEdit(x.F, "P1", 1, "P3").Rows.Count)
        Dim q = R.GetRespuestaValidacionF(x.F, x.S)
        Assert.Equal(3, q.Rows.Count)
        ' One row per question; P2's row names P1, the rule that references it.
        Assert.Equal("P1", CStr(q.Select("Nemotecnico = 'P2'")(0)("Control")))
        Assert.Equal(x.P(1), R.GetSeccionNroPregunta(x.F, 2).Rows(0)("IdPregunta").ToString())
        ' Removes both links of rule P1, so the count is 2.
        Assert.Equal(2, R.EliminarValidacionRespuesta(x.F, "P1", 1))
        Assert.Equal(0, R.GetValidacionRespuestaEdit(x.F, "P1", 1, "P2").Rows.Count)
    End Sub

    <Fact>
    Public Sub R5_VisitGroupAndVisitStoredBothOrNeither()
        Dim x As New RespuestaRig(2)
        R.InsertarValidacionF(x.F, "P1", 1, 1, "e", "m")
        Assert.Equal(1, R.InsertarValidacionFRespuesta(x.F, "P1", 1, "P2", x.F, x.S, x.P(1), 2, Nothing))
        Assert.Equal(1, R.InsertarValidacionFRespuestaValor(x.F, "P1", 1, "P2", x.F, x.S, x.P(1), "1", 1, 2, 3))
        Dim t = R.GetValidacionRespuestaEdit(x.F, "P1", 1, "P2")
        ' A group given without a visit is stored as null in both columns, while group 2 with
        ' visit 3 keeps both.
        Assert.True(IsDBNull(t.Rows(0)("GrupoVisita")) AndAlso IsDBNull(t.Rows(0)("NumeroVisita")))
        Assert.Equal(2, CInt(t.Rows(1)("GrupoVisita")))
        Assert.Equal(3, CInt(t.Rows(1)("NumeroVisita")))
    End Sub

    <Fact>
    Public Sub R6_QAAndQCMessages()
        Dim x As New RespuestaRig(2), h = x.Cab(Fresh.Text("A"))
        R.InsertarValidacionF(x.F, "P1", 1, 1, "e", "qa1")
        R.InsertarValidacionF(x.F, "P1", 2, 1, "e", "qc1")
        R.InsertarValidacionF(x.F, "P2", 1, 1, "e", "qa2")
        ' Rules with 1 as the third argument come back as QA messages and those with 2 as QC, each
        ' only for the question whose mnemonic names the rule.
        Dim qa = R.GetMensajeRespuestaQA(h, x.F, x.S, x.P(0)), qc = R.GetMensajeQC(h, x.F, x.S, x.P(0))
        Assert.Equal(1, qa.Rows.Count)
        Assert.Equal("qa1", CStr(qa.Rows(0)("Mensaje")))
        Assert.Equal(1, qc.Rows.Count)
        Assert.Equal("qc1", CStr(qc.Rows(0)("Mensaje")))
        ' P2 has only a QA rule, so it gets no QC message.
        Assert.Equal(0, R.GetMensajeQC(h, x.F, x.S, x.P(1)).Rows.Count)
    End Sub

    <Fact>
    Public Sub R7_Lookups()
        Assert.True(R.GetAccion().Rows.Count >= 4)
        ' These values come from seeded reference data: combo 1's second item is Femenino in es
        ' and Female in en.
        Assert.Equal("Femenino", CStr(R.GetParametros(1).Rows(1)("Descripcion")))
        Assert.Equal("Female", CStr(R.GetParametrosIdioma(1, "en").Rows(1)("Descripcion")))
        Assert.Equal(3, R.ListarDepartamentos().Rows.Count)
        Assert.Equal(3, R.ListarDistritos("0701").Rows.Count)
        Dim lima = R.ListarDistritosLimaExcCallao()
        Assert.Equal(6, lima.Rows.Count)
        ' Every district returned belongs to province 1501.
        Assert.Empty(lima.Select("CodigoProvincia <> '1501'"))
    End Sub
End Class
