''' <summary>
''' Tests CDReporte's report queries on forms built by RespuestaRig, each with its own project, site
''' and form so that counts are exact. It covers question listings, including one with a question
''' excluded, options read by question type, answer data, cross tables of two questions, completion
''' totals and a per-project demographic count.
''' </summary>
Public Class CDReporteTests
    Private ReadOnly T As New CDReporte()

    <Fact>
    Public Sub T1_QuestionsAndOptions()
        Dim x As New RespuestaRig(2, "01", 1), et As New CDEtiqueta()
        Dim e = et.InsertarEtiqueta(x.P(0), "E", "Si/No", "u").Rows(0)("IdEtiqueta").ToString()
        et.InsertarOpcion(e, "1", "Si", 1) : et.InsertarOpcion(e, "2", "No", 2)
        Dim f = New Guid(x.F), p = New Guid(x.P(0))
        Assert.Equal(2, T.GetListaPreguntas(f).Rows.Count)
        Dim ex = T.GetListaExcluyePregunta(f, p)
        Assert.Equal(1, ex.Rows.Count)
        Assert.Equal(x.P(1), ex.Rows(0)("IdPregunta").ToString())
        ' RU reads options from the question's label, while CB reads the question's combo, whose
        ' second item is Femenino.
        Dim o = T.GetOpcionesPregunta(f, p, "RU")
        Assert.Equal(2, o.Rows.Count)
        Assert.Equal("No", CStr(o.Rows(1)("Glosa")))
        Assert.Equal("Femenino", CStr(T.GetOpcionesPregunta(f, p, "CB").Rows(1)("Glosa")))
    End Sub

    <Fact>
    Public Sub T2_ReportData()
        Dim x As New RespuestaRig(2, "02"), h1 = x.Cab(Fresh.Text("A")), h2 = x.Cab(Fresh.Text("B"), 1, "16/03/2024", 0)
        x.Resp(h1, 0, "1") : x.Resp(h1, 1, "2") : x.Resp(h2, 0, "1") : x.Resp(h2, 1, "1")
        Assert.Equal(2, T.GetDatosRespuesta(x.P(0)).Rows.Count)
        Dim k = T.GetCrucePreguntas(x.F, x.P(0), x.P(1))
        Assert.Equal(2, k.Rows.Count)
        Assert.Equal(1, CInt(k.Select("ValorFila = '1' AND ValorColumna = '2'")(0)("Cantidad")))
        Dim tot = T.GetFormatosTotal(New Guid(x.F)).Rows(0)
        Assert.Equal(2, CInt(tot("Total")))
        ' h2 was written with completo 0, so only h1 counts as complete.
        Assert.Equal(1, CInt(tot("Completos")))
        Dim dem = T.GetFormatosDemografico(x.Proy, "es")
        Assert.Equal(1, dem.Rows.Count)
        Assert.Equal(2, CInt(dem.Rows(0)("Participantes")))
    End Sub

    <Fact>
    Public Sub T2_CrossTableCountsEachPairOncePerHeader()
        Dim x As New RespuestaRig(2), r As New CDRespuesta()
        For i = 1 To 2
            Dim h = x.Cab(Fresh.Text("A"))
            x.Resp(h, 0, "1") : x.Resp(h, 1, "2")
            r.InsertarDetalleValor(h, x.F, x.S, x.P(0), "1", "1") : r.InsertarDetalleValor(h, x.F, x.S, x.P(0), "1", "2")
        Next
        Dim k = T.GetCrucePreguntas(x.F, x.P(0), x.P(1))
        Assert.Equal(1, k.Rows.Count)
        ' Two value rows per header do not multiply the pair: two headers give a count of 2.
        Assert.Equal(2, CInt(k.Rows(0)("Cantidad")))
    End Sub
End Class
