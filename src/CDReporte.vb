' Reads report data from SQL Server through stored procedures, with one public function per
' procedure, each returning a new DataTable. Every function follows the same steps: build a
' SqlDataAdapter around a procedure name and the shared connection, mark the command as a stored
' procedure, bind arguments with AddWithValue, then Fill. The connection is shared instance state,
' but no call leaves it open, because Fill opens a closed connection and closes it again. The
' functions can therefore be called in any order.
Imports System.Data.SqlClient
Imports System.Configuration

Public Class CDReporte

    ''' <summary>
    ''' Read once, when the instance is created. cn is built from it at that same moment, so a later
    ''' configuration change does not reach an existing instance.
    ''' </summary>
    Private Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    Private cn As SqlConnection = New SqlConnection(Conn)

    ''' <summary>
    ''' These constants are the command text for each adapter. With CommandType.StoredProcedure, the
    ''' text is sent as the procedure name, so it must match a procedure in the database.
    ''' </summary>
    Const spSPS_REPORTE_FORMATO_TOTAL As String = "SPS_REPORTE_FORMATO_TOTAL"
    Const spSPS_REPORTE_CROSSREF_PREGUNTA As String = "SPS_REPORTE_CROSSREF_PREGUNTA"
    Const spSPS_REPORTE_LISTA_EXCLUYE_PREGUNTA As String = "SPS_REPORTE_LISTA_EXCLUYE_PREGUNTA"
    Const spSPS_REPORTE_DATOS_DETALLE As String = "SPS_REPORTE_DATOS_DETALLE"
    Const spSPS_REPORTE_LISTA_OPCIONES_PREGUNTA As String = "SPS_REPORTE_LISTA_OPCIONES_PREGUNTA"
    Const spSPS_REPORTE_FORMATOS_DEMOGRAFICO As String = "SPS_REPORTE_FORMATOS_DEMOGRAFICO"
    Const spSPS_REPORTE_LISTA_PREGUNTAS As String = "SPS_REPORTE_LISTA_PREGUNTAS"

    ''' <summary>
    ''' AddWithValue infers the SQL type from the argument, so a Guid is sent as uniqueidentifier.
    ''' When no rows match, an empty table is returned rather than Nothing.
    ''' </summary>
    Public Function GetListaPreguntas(ByVal IdFormato As Guid) As DataTable

        Dim Adapter As New SqlDataAdapter(spSPS_REPORTE_LISTA_PREGUNTAS, cn)
        Dim Dt As New DataTable

        With Adapter.SelectCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.AddWithValue("@IdFormato", IdFormato)
        End With

        Adapter.Fill(Dt)

        Return Dt

    End Function

    Public Function GetFormatosDemografico(ByVal CodigoProyecto As Integer, ByVal IdIdioma As String) As DataTable

        Dim Adapter As New SqlDataAdapter(spSPS_REPORTE_FORMATOS_DEMOGRAFICO, cn)
        Dim Dt As New DataTable

        With Adapter.SelectCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
            .Parameters.AddWithValue("@IdIdioma", IdIdioma)
        End With

        Adapter.Fill(Dt)

        Return Dt

    End Function

    Public Function GetOpcionesPregunta(ByVal IdFormato As Guid, ByVal IdPregunta As Guid, ByVal Tipo As String) As DataTable

        Dim Adapter As New SqlDataAdapter(spSPS_REPORTE_LISTA_OPCIONES_PREGUNTA, cn)
        Dim Dt As New DataTable

        With Adapter.SelectCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.AddWithValue("@IdFormato", IdFormato)
            .Parameters.AddWithValue("@Idpregunta", IdPregunta)
            .Parameters.AddWithValue("@Tipo", Tipo)
        End With

        Adapter.Fill(Dt)

        Return Dt

    End Function

    ''' <summary>
    ''' IdPregunta is a String here, so it is sent as nvarchar text rather than as a Guid.
    ''' </summary>
    Public Function GetDatosRespuesta(ByVal IdPregunta As String) As DataTable

        Dim Adapter As New SqlDataAdapter(spSPS_REPORTE_DATOS_DETALLE, cn)
        Dim Dt As New DataTable

        With Adapter.SelectCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.AddWithValue("@Idpregunta", IdPregunta)
        End With

        Adapter.Fill(Dt)

        Return Dt

    End Function

    Public Function GetListaExcluyePregunta(ByVal IdFormato As Guid, ByVal IdPregunta As Guid) As DataTable

        Dim Adapter As New SqlDataAdapter(spSPS_REPORTE_LISTA_EXCLUYE_PREGUNTA, cn)
        Dim Dt As New DataTable

        With Adapter.SelectCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.AddWithValue("@IdFormato", IdFormato)
            .Parameters.AddWithValue("@Idpregunta", IdPregunta)
        End With

        Adapter.Fill(Dt)

        Return Dt

    End Function

    ''' <summary>
    ''' All three identifiers arrive as strings, so AddWithValue sends them as nvarchar and any
    ''' conversion to the procedure's parameter types happens on the server.
    ''' </summary>
    Public Function GetCrucePreguntas(ByVal IdFormato As String, ByVal Idpregunta As String, ByVal IdPreguntaCol As String) As DataTable

        Dim Adapter As New SqlDataAdapter(spSPS_REPORTE_CROSSREF_PREGUNTA, cn)
        Dim Dt As New DataTable

        With Adapter.SelectCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.AddWithValue("@IdFormato", IdFormato)
            .Parameters.AddWithValue("@Idpregunta", Idpregunta)
            .Parameters.AddWithValue("@IdPreguntaCol", IdPreguntaCol)
        End With

        Adapter.Fill(Dt)

        Return Dt

    End Function

    ''' <summary>
    ''' Fill loads only the first result set the procedure returns for this format into the table.
    ''' </summary>
    Public Function GetFormatosTotal(ByVal idFormato As Guid) As DataTable

        Dim Adapter As New SqlDataAdapter(spSPS_REPORTE_FORMATO_TOTAL, cn)
        Dim Dt As New DataTable

        With Adapter.SelectCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.AddWithValue("@IdFormato", idFormato)
        End With

        Adapter.Fill(Dt)

        Return Dt

    End Function


End Class
