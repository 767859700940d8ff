' Wraps stored-procedure calls for several kinds of rows: header rows keyed by IdCabecera, answers
' and answer values keyed by header, format, section and question, validation rules tied to a
' format and control, and plain lookup lists. Each public method binds its arguments to one
' procedure named by a constant below and runs it on the instance's single connection, cn. Reading
' methods fill and return a DataTable and let any exception reach the caller. Writing methods open
' cn, run the procedure in a transaction of their own, commit and close, then return the
' procedure's row count, or -1 after closing cn on any exception. All methods share cn, so calls
' on one instance must run one at a time, and cn must be closed when each call begins.
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Holds no state except its connection, and each instance builds its own SqlConnection, so
''' separate instances do not share one.
''' </summary>
Public Class CDRespuesta
    ''' <summary>
    ''' Read once, when the instance is created. If the eConnectionString app setting is missing,
    ''' the connection gets no connection string and the error appears only at the first Open or
    ''' Fill, not at construction.
    ''' </summary>
    Dim Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    ''' <summary>
    ''' Shared by every method. The writers call Open and Close themselves. SqlDataAdapter.Fill
    ''' opens cn only if it is closed and returns it to closed afterwards, even when Fill throws.
    ''' </summary>
    Dim cn As New SqlConnection(Conn)
    ''' <summary>
    ''' Procedure names, each used by exactly one method. The SqlCommand or SqlDataAdapter is built
    ''' from the name and then CommandType.StoredProcedure is set, so each string must match a
    ''' database procedure name exactly.
    ''' </summary>
    Const spSPS_DETALLE As String = "SPS_DETALLE"
    Const spSPS_LISTAR_PTIDS_LIBRE As String = "SPS_LISTAR_PTIDS_LIBRE"
    Const spSPS_DETALLE_VALOR As String = "SPS_DETALLE_VALOR"
    Const spSPS_DEPARTAMENTOS As String = "SPS_DEPARTAMENTOS"
    Const spSPS_DISTRITO As String = "SPS_DISTRITO"
    Const spSPS_DISTRITO_LIMA_EXC_CALLAO As String = "SPS_DISTRITO_LIMA_EXC_CALLAO"

    Const spSPS_PARAMETROS As String = "SPS_PARAMETROS"
    Const spSPS_PARAMETROS_IDIOMA As String = "SPS_PARAMETROS_IDIOMA"
    Const spSPS_ACCIONRESPUESTA As String = "SPS_ACCIONRESPUESTA"
    Const spSPS_VALIDACION_FORMATO As String = "SPS_VALIDACION_FORMATO"
    Const spSPS_VALIDACION_FORMATO_DETALLE As String = "SPS_VALIDACION_FORMATO_DETALLE"
    Const spSPS_VALIDACION_FORMATO_DETALLE_VALOR As String = "SPS_VALIDACION_FORMATO_DETALLE_VALOR"
    Const spSPS_VALIDACION_FORMATO_CONTROL As String = "SPS_VALIDACION_FORMATO_CONTROL"
    Const spSPS_CODIGO_DUPLICADO As String = "SPS_CODIGO_DUPLICADO"
    Const spSPI_CABECERA As String = "SPI_CABECERA"
    Const spSPI_DETALLE As String = "SPI_DETALLE"
    Const spSPI_DETALLE_VALOR As String = "SPI_DETALLE_VALOR"
    Const spSPU_DETALLE_VALOR As String = "SPU_DETALLE_VALOR"
    Const spSPS_LOG_FORMATO_X_VISITA As String = "SPS_LOG_FORMATO_X_VISITA"
    Const spSPS_DETALLE_ERROR As String = "SPS_DETALLE_ERROR"
    Const spSPS_DETALLE_QA As String = "SPS_DETALLE_QA"
    Const spSPU_CABECERA As String = "SPU_CABECERA"
    Const spSPD_DETALLE As String = "SPD_DETALLE"
    Const spSPD_DETALLE_VALOR As String = "SPD_DETALLE_VALOR"
    Const spSPS_DETALLE_VALIDACION_FORMATO As String = "SPS_DETALLE_VALIDACION_FORMATO"
    Const spSPI_VALIDACION_FORMATO As String = "SPI_VALIDACION_FORMATO"
    Const spSPI_VALIDACION_FORMATO_CONTROL As String = "SPI_VALIDACION_FORMATO_CONTROL"
    Const spSPI_VALIDACION_FORMATO_DETALLE As String = "SPI_VALIDACION_FORMATO_DETALLE"
    Const spSPI_VALIDACION_FORMATO_DETALLE_VALOR As String = "SPI_VALIDACION_FORMATO_DETALLE_VALOR"
    Const spSPS_SECCION_NUMERO_PREGUNTA As String = "SPS_SECCION_NUMERO_PREGUNTA"
    Const spSPS_VALIDACION_DETALLE As String = "SPS_VALIDACION_DETALLE"
    Const spSPU_VALIDACION_FORMATO As String = "SPU_VALIDACION_FORMATO"
    Const spSPD_VALIDACION_DETALLE As String = "SPD_VALIDACION_DETALLE"
    ''' <summary>
    ''' Runs spSPD_VALIDACION_DETALLE with format, control and Tipo, and returns the reported row
    ''' count or -1. GetValidacionRespuestaEdit reads with the same three keys plus a destination
    ''' control.
    ''' </summary>
    Public Function EliminarValidacionRespuesta(ByVal IdFormato As String, ByVal Control As String, ByVal Tipo As Integer) As Integer
        Dim cmd As New SqlCommand(spSPD_VALIDACION_DETALLE, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim Mensaje As String
        Try
            ' Open requires cn to be closed. Every path through these writers closes cn again
            ' before returning, so the next sequential call can reopen it.
            cn.Open()
            Dim tr As SqlTransaction
            ' The transaction starts on the open connection and must be attached to the command
            ' before it executes. SqlClient refuses to run a command that has no Transaction while
            ' its connection holds a pending local transaction.
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            ' With an explicit Size on a VarChar parameter, SqlClient cuts longer values to that
            ' size before sending. A 45-character IdFormato reaches the procedure as its first 40
            ' characters.
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Control", SqlDbType.VarChar, 50)).Value = Control
            cmd.Parameters.Add(New SqlParameter("@Tipo", SqlDbType.Int, 4)).Value = Tipo
            cmd.Transaction = tr
            ' ExecuteNonQuery returns the number of rows the procedure reports as affected, and
            ' that number becomes the result. A value of 0 means the call ran but changed nothing.
            Resultado = cmd.ExecuteNonQuery
            ' Commit comes before Close. If anything earlier throws, the catch closes cn with the
            ' transaction still open, and Close rolls back pending work, so nothing from the
            ' failed call is kept.
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            ' Both handlers do the same thing: keep the message in a local, close cn so later
            ' calls can open it, and report -1. SqlException is listed first because the general
            ' Exception handler would otherwise catch it too.
            Mensaje = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            Mensaje = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Sends the same six values as InsertarValidacionF, with the same types and sizes, but to
    ''' spSPU_VALIDACION_FORMATO. A caller can therefore build one set of arguments and choose
    ''' insert or edit.
    ''' </summary>
    Public Function EditarValidacionF(ByVal IdFormato As String, ByVal Control As String, _
            ByVal TipoError As Integer, ByVal TipoValidacion As Integer, _
            ByVal Expresion As String, ByVal Mensaje As String _
            ) As Integer
        Dim cmd As New SqlCommand(spSPU_VALIDACION_FORMATO, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        ' The local is named msj because the parameter Mensaje already uses that name in this
        ' scope.
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Control", SqlDbType.VarChar, 50)).Value = Control
            cmd.Parameters.Add(New SqlParameter("@TipoError", SqlDbType.Int, 4)).Value = TipoError
            cmd.Parameters.Add(New SqlParameter("@TipoValidacion", SqlDbType.Int, 4)).Value = TipoValidacion
            ' Expresion is cut at 200 characters and Mensaje at 400. A 250-character expression
            ' reaches the procedure as its first 200 characters, with no error raised.
            cmd.Parameters.Add(New SqlParameter("@Expresion", SqlDbType.VarChar, 200)).Value = Expresion
            cmd.Parameters.Add(New SqlParameter("@Mensaje", SqlDbType.VarChar, 400)).Value = Mensaje
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Reads rows for the format, control and Tipo that EliminarValidacionRespuesta also uses,
    ''' narrowed further by ControlDestino. An empty DataTable means the procedure selected nothing.
    ''' Unlike the writers, failures here surface as exceptions.
    ''' </summary>
    Public Function GetValidacionRespuestaEdit(ByVal IdFormato As String, ByVal Control As String, ByVal Tipo As Integer, ByVal ControlDestino As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VALIDACION_DETALLE, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        ' AddWithValue infers the SQL type from the .NET value: strings go as NVarChar with their
        ' own length, Integers as Int. A Nothing argument leaves the parameter without a value,
        ' which is not the same as sending DBNull.Value.
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@Control", Control)
        da.SelectCommand.Parameters.AddWithValue("@Tipo", Tipo)
        da.SelectCommand.Parameters.AddWithValue("@ControlDestino", ControlDestino)
        da.Fill(dt)
        Return dt
    End Function

    Public Function GetSeccionNroPregunta(ByVal IdFormato As String, ByVal NroPregunta As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_SECCION_NUMERO_PREGUNTA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@Numero", NroPregunta)
        da.Fill(dt)
        Return dt
    End Function


    ''' <summary>
    ''' Has the parameters of InsertarValidacionFRespuesta plus Valor and IdControl, and calls
    ''' spSPI_VALIDACION_FORMATO_DETALLE_VALOR. GetValidacionFRespuestaValor reads these rows by
    ''' format, control, TipoError, PTID and project.
    ''' </summary>
    Public Function InsertarValidacionFRespuestaValor(ByVal IdFormato As String, ByVal Control As String, _
            ByVal TipoError As Integer, ByVal ControlD As String, ByVal IdFormatoD As String, _
            ByVal IdSeccionD As String, ByVal IdPreguntaD As String, _
            ByVal Valor As String, ByVal IdControl As Integer, ByVal GrupoVisita As Nullable(Of Integer), ByVal NumeroVisita As Nullable(Of Integer)) As Integer

        Dim cmd As New SqlCommand(spSPI_VALIDACION_FORMATO_DETALLE_VALOR, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Control", SqlDbType.VarChar, 50)).Value = Control
            cmd.Parameters.Add(New SqlParameter("@TipoError", SqlDbType.Int, 4)).Value = TipoError
            cmd.Parameters.Add(New SqlParameter("@ControlD", SqlDbType.VarChar, 50)).Value = ControlD
            cmd.Parameters.Add(New SqlParameter("@IdFormatoD", SqlDbType.VarChar, 40)).Value = IdFormatoD
            cmd.Parameters.Add(New SqlParameter("@IdSeccionD", SqlDbType.VarChar, 40)).Value = IdSeccionD
            cmd.Parameters.Add(New SqlParameter("@IdPreguntaD", SqlDbType.VarChar, 40)).Value = IdPreguntaD
            ' Valor is limited to 255 characters here, the same limit the detail-value methods
            ' use.
            cmd.Parameters.Add(New SqlParameter("@Valor", SqlDbType.VarChar, 255)).Value = Valor
            cmd.Parameters.Add(New SqlParameter("@IdControl", SqlDbType.Int, 4)).Value = IdControl
            ' The visit group and number are sent only as a pair. If either one is Nothing, both
            ' go as NULL. For example, GrupoVisita = 2 with NumeroVisita = Nothing stores NULL for
            ' both, not 2 and NULL.
            If NumeroVisita.HasValue AndAlso GrupoVisita.HasValue Then
                cmd.Parameters.Add(New SqlParameter("@GrupoVisita", SqlDbType.Int, 4)).Value = GrupoVisita.Value
                cmd.Parameters.Add(New SqlParameter("@NumeroVisita", SqlDbType.Int, 4)).Value = NumeroVisita.Value
            Else
                ' DBNull.Value is what makes SqlClient send SQL NULL. Leaving Value as Nothing
                ' would send no value at all.
                cmd.Parameters.Add(New SqlParameter("@GrupoVisita", SqlDbType.Int, 4)).Value = DBNull.Value
                cmd.Parameters.Add(New SqlParameter("@NumeroVisita", SqlDbType.Int, 4)).Value = DBNull.Value
            End If

            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Same arguments as InsertarValidacionFRespuestaValor without Valor and IdControl, sent to
    ''' spSPI_VALIDACION_FORMATO_DETALLE. GetValidacionFRespuesta reads these rows.
    ''' </summary>
    Public Function InsertarValidacionFRespuesta(ByVal IdFormato As String, ByVal Control As String, _
           ByVal TipoError As Integer, ByVal ControlD As String, ByVal IdFormatoD As String, _
           ByVal IdSeccionD As String, ByVal IdPreguntaD As String, ByVal GrupoVisita As Nullable(Of Integer), ByVal NumeroVisita As Nullable(Of Integer)) As Integer

        Dim cmd As New SqlCommand(spSPI_VALIDACION_FORMATO_DETALLE, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Control", SqlDbType.VarChar, 50)).Value = Control
            cmd.Parameters.Add(New SqlParameter("@TipoError", SqlDbType.Int, 4)).Value = TipoError
            cmd.Parameters.Add(New SqlParameter("@ControlD", SqlDbType.VarChar, 50)).Value = ControlD
            cmd.Parameters.Add(New SqlParameter("@IdFormatoD", SqlDbType.VarChar, 40)).Value = IdFormatoD
            cmd.Parameters.Add(New SqlParameter("@IdSeccionD", SqlDbType.VarChar, 40)).Value = IdSeccionD
            cmd.Parameters.Add(New SqlParameter("@IdPreguntaD", SqlDbType.VarChar, 40)).Value = IdPreguntaD
            ' Same pairing rule as in InsertarValidacionFRespuestaValor: both visit values are
            ' sent, or both are NULL.
            If NumeroVisita.HasValue AndAlso GrupoVisita.HasValue Then
                cmd.Parameters.Add(New SqlParameter("@GrupoVisita", SqlDbType.Int, 4)).Value = GrupoVisita.Value
                cmd.Parameters.Add(New SqlParameter("@NumeroVisita", SqlDbType.Int, 4)).Value = NumeroVisita.Value
            Else
                cmd.Parameters.Add(New SqlParameter("@GrupoVisita", SqlDbType.Int, 4)).Value = DBNull.Value
                cmd.Parameters.Add(New SqlParameter("@NumeroVisita", SqlDbType.Int, 4)).Value = DBNull.Value
            End If
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Stores Control with ControlExpr for a format and TipoError. GetValidacionFControl reads back
    ''' with the first three of these values. ControlExpr is capped at 50 characters, like Control.
    ''' </summary>
    Public Function InsertarValidacionFControl(ByVal IdFormato As String, ByVal Control As String, _
             ByVal TipoError As Integer, ByVal ControlExpr As String _
             ) As Integer

        Dim cmd As New SqlCommand(spSPI_VALIDACION_FORMATO_CONTROL, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Control", SqlDbType.VarChar, 50)).Value = Control
            cmd.Parameters.Add(New SqlParameter("@TipoError", SqlDbType.Int, 4)).Value = TipoError
            cmd.Parameters.Add(New SqlParameter("@ControlExpr", SqlDbType.VarChar, 50)).Value = ControlExpr
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Sends the same six parameters as EditarValidacionF, to spSPI_VALIDACION_FORMATO instead.
    ''' GetValidacionF later reads by format and TipoError only.
    ''' </summary>
    Public Function InsertarValidacionF(ByVal IdFormato As String, ByVal Control As String, _
            ByVal TipoError As Integer, ByVal TipoValidacion As Integer, _
            ByVal Expresion As String, ByVal Mensaje As String _
            ) As Integer

        Dim cmd As New SqlCommand(spSPI_VALIDACION_FORMATO, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Control", SqlDbType.VarChar, 50)).Value = Control
            cmd.Parameters.Add(New SqlParameter("@TipoError", SqlDbType.Int, 4)).Value = TipoError
            cmd.Parameters.Add(New SqlParameter("@TipoValidacion", SqlDbType.Int, 4)).Value = TipoValidacion
            cmd.Parameters.Add(New SqlParameter("@Expresion", SqlDbType.VarChar, 200)).Value = Expresion
            cmd.Parameters.Add(New SqlParameter("@Mensaje", SqlDbType.VarChar, 400)).Value = Mensaje
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Only format and section are passed, with no IdCabecera, so what it returns cannot depend on
    ''' a particular header chosen here.
    ''' </summary>
    Public Function GetRespuestaValidacionF(ByVal IdFormato As String, ByVal IdSeccion As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_DETALLE_VALIDACION_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Runs spSPD_DETALLE keyed only by IdCabecera. It has its own transaction, separate from
    ''' EliminarDetalleValor.
    ''' </summary>
    Public Function EliminarDetalle(ByVal IdCabecera As Integer) As Integer
        Dim cmd As New SqlCommand(spSPD_DETALLE, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Committed on its own. A caller that clears both details and detail values through
    ''' EliminarDetalle and this method makes two separate commits, so a failure in the second call
    ''' does not undo the first.
    ''' </summary>
    Public Function EliminarDetalleValor(ByVal IdCabecera As Integer) As Integer
        Dim cmd As New SqlCommand(spSPD_DETALLE_VALOR, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Takes the header fields of InsertarCabecera plus IdCabecera, without logStatus or Completo.
    ''' It returns the row count from ExecuteNonQuery rather than a selected value.
    ''' </summary>
    Public Function ActualizarCabecera(ByVal IdCabecera As Integer, ByVal Codigo As String, ByVal FechaVisita As String, _
        ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer, _
        ByVal Nombres As String, ByVal IdFormato As String, ByVal CodigoLocal As Integer, _
                                  ByVal CodigoProyecto As Integer, _
        ByVal CodigoUsuario As String) As Integer

        Dim cmd As New SqlCommand(spSPU_CABECERA, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera
            cmd.Parameters.Add(New SqlParameter("@Codigo", SqlDbType.VarChar, 30)).Value = Codigo
            ' FechaVisita stays as text of at most 10 characters. Nothing here parses it, so its
            ' layout is whatever the caller and the procedure agree on.
            cmd.Parameters.Add(New SqlParameter("@FechaVisita", SqlDbType.VarChar, 10)).Value = FechaVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4)).Value = CodigoGrupoVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoVisita", SqlDbType.Int, 4)).Value = CodigoVisita
            cmd.Parameters.Add(New SqlParameter("@Nombres", SqlDbType.VarChar, 100)).Value = Nombres
            ' IdFormato is declared VarChar 50 here and in the detail methods, but 40 in the
            ' validation methods. A 45-character id reaches these procedures whole and is cut to
            ' 40 in those.
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4)).Value = CodigoLocal
            cmd.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4)).Value = CodigoProyecto
            ' CodigoUsuario is cut at 10 characters and Nombres at 100, with no error raised.
            cmd.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Uses the same four keys as GetMensajeQC and GetRespuesta (header, format, section, question)
    ''' but reads spSPS_DETALLE_QA.
    ''' </summary>
    Public Function GetMensajeRespuestaQA(ByVal IdCabecera As Integer, ByVal IdFormato As String _
            , ByVal IdSeccion As String, ByVal IdPregunta As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_DETALLE_QA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdCabecera", IdCabecera)
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        da.Fill(dt)
        Return dt
    End Function


    ''' <summary>
    ''' Same keys as GetMensajeRespuestaQA, reading spSPS_DETALLE_ERROR instead.
    ''' </summary>
    Public Function GetMensajeQC(ByVal IdCabecera As Integer, ByVal IdFormato As String, _
            ByVal IdSeccion As String, ByVal IdPregunta As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_DETALLE_ERROR, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdCabecera", IdCabecera)
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        da.Fill(dt)
        Return dt
    End Function

    Public Function GetLogFormatoVisita(ByVal IdFormato As String, ByVal PTID As String, ByVal CodigoProyecto As Integer, ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LOG_FORMATO_X_VISITA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@Codigo", PTID)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@CodigoGrupoVisita", CodigoGrupoVisita)
        da.SelectCommand.Parameters.AddWithValue("@CodigoVisita", CodigoVisita)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Sends the header, format, section, question, IdValor and IdControl together with the new
    ''' text. The procedure decides which of these keys select the row.
    ''' </summary>
    Public Function ActualizarDetalleValor(ByVal IdCabecera As Integer, ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String, _
            ByVal IdValor As String, ByVal IdControl As Integer, ByVal Valor As String) As Integer

        Dim cmd As New SqlCommand(spSPU_DETALLE_VALOR, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 50)).Value = IdPregunta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 255)).Value = IdValor
            cmd.Parameters.Add(New SqlParameter("@IdControl", SqlDbType.Int, 4)).Value = IdControl
            ' The Valor argument is bound to @Comentario, so the procedure receives it under that
            ' name, cut at 255 characters.
            cmd.Parameters.Add(New SqlParameter("@Comentario", SqlDbType.VarChar, 255)).Value = Valor
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Sends the keys of ActualizarDetalleValor without the text, to spSPI_DETALLE_VALOR.
    ''' GetRespuestaValor reads with the first four of these keys.
    ''' </summary>
    Public Function InsertarDetalleValor(ByVal IdCabecera As Integer, ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String, ByVal IdValor As String, ByVal IdControl As String) As Integer
        Dim cmd As New SqlCommand(spSPI_DETALLE_VALOR, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 50)).Value = IdPregunta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 255)).Value = IdValor
            ' IdControl arrives as a String but is bound as Int. SqlClient converts it when the
            ' command runs, so "12" is sent as 12, while text that is not numeric throws and the
            ' catch returns -1.
            cmd.Parameters.Add(New SqlParameter("@IdControl", SqlDbType.Int, 4)).Value = IdControl
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Writes one answer row for a header, format, section and question, with ListaValores as its
    ''' value. GetRespuesta reads by the same four keys.
    ''' </summary>
    Public Function InsertarDetalle(ByVal IdCabecera As Integer, ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String, ByVal ListaValores As String) As Integer
        Dim cmd As New SqlCommand(spSPI_DETALLE, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 50)).Value = IdPregunta
            ' An empty ListaValores becomes SQL NULL. In VB a Nothing string also compares equal
            ' to "", so Nothing becomes NULL too, while a single space is stored as given. IIf
            ' evaluates both branches, which does no harm here because neither has side effects.
            cmd.Parameters.Add(New SqlParameter("@Valor", SqlDbType.VarChar, 255)).Value = IIf(ListaValores = "", DBNull.Value, ListaValores)
            cmd.Transaction = tr
            Resultado = cmd.ExecuteNonQuery
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Sends every header field plus logStatus and Completo to spSPI_CABECERA. It is the only
    ''' writer that returns a value selected by the procedure rather than a row count.
    ''' </summary>
    Public Function InsertarCabecera(ByVal Codigo As String, ByVal FechaVisita As String, _
        ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer, _
        ByVal Nombres As String, ByVal IdFormato As String, ByVal CodigoLocal As Integer, _
                          ByVal CodigoProyecto As Integer, _
        ByVal CodigoUsuario As String, ByVal logStatus As Integer, ByVal Completo As Integer _
        ) As Integer

        Dim cmd As New SqlCommand(spSPI_CABECERA, cn)
        Dim Rpta As Integer
        Dim Resultado As Integer
        Dim msj As String
        Try
            cn.Open()
            Dim tr As SqlTransaction
            tr = cn.BeginTransaction
            cmd.Transaction = tr
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@Codigo", SqlDbType.VarChar, 30)).Value = Codigo
            cmd.Parameters.Add(New SqlParameter("@FechaVisita", SqlDbType.VarChar, 10)).Value = FechaVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4)).Value = CodigoGrupoVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoVisita", SqlDbType.Int, 4)).Value = CodigoVisita
            cmd.Parameters.Add(New SqlParameter("@Nombres", SqlDbType.VarChar, 100)).Value = Nombres
            '''''Particularidad
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4)).Value = CodigoLocal
            cmd.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4)).Value = CodigoProyecto
            cmd.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cmd.Parameters.Add(New SqlParameter("@logStatus", SqlDbType.Int, 4)).Value = logStatus
            cmd.Parameters.Add(New SqlParameter("@Completo", SqlDbType.Int, 4)).Value = Completo
            cmd.Transaction = tr
            ' ExecuteScalar returns the first column of the first row the procedure selects, and
            ' CInt converts it, so a selected 57 makes the method return 57. With no row selected,
            ' ExecuteScalar gives Nothing and CInt(Nothing) is 0. A NULL value makes CInt throw,
            ' and the catch turns that into -1.
            Resultado = CInt(cmd.ExecuteScalar)
            tr.Commit()
            cn.Close()
            Rpta = Resultado
        Catch ex As SqlException
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        Catch ex As Exception
            msj = ex.Message.ToString
            cn.Close()
            Rpta = -1
        End Try
        Return Rpta
    End Function

    ''' <summary>
    ''' Returns whatever the procedure selects for this PTID within one project and local. An empty
    ''' table means it selected nothing.
    ''' </summary>
    Public Function GetDuplicadoPTID(ByVal Ptid As String, ByVal CodigoProyecto As Integer, ByVal CodigoLocal As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_CODIGO_DUPLICADO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@PTID", Ptid)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Reads by the same format, control and TipoError that InsertarValidacionFControl stores.
    ''' </summary>
    Public Function GetValidacionFControl(ByVal IdFormato As String, ByVal Control As String, ByVal TipoError As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VALIDACION_FORMATO_CONTROL, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@Control", Control)
        da.SelectCommand.Parameters.AddWithValue("@TipoError", TipoError)
        da.Fill(dt)
        Return dt
    End Function


    ''' <summary>
    ''' Filters by format, control and TipoError plus PTID and project. The visit group and number
    ''' accepted on insert are not part of this lookup.
    ''' </summary>
    Public Function GetValidacionFRespuestaValor(ByVal IdFormato As String, ByVal Control As String, ByVal TipoError As Integer, ByVal PTID As String, ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VALIDACION_FORMATO_DETALLE_VALOR, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@Control", Control)
        da.SelectCommand.Parameters.AddWithValue("@TipoError", TipoError)
        da.SelectCommand.Parameters.AddWithValue("@PTID", PTID)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function


    ''' <summary>
    ''' Same filters as GetValidacionFRespuestaValor, reading the rows InsertarValidacionFRespuesta
    ''' writes.
    ''' </summary>
    Public Function GetValidacionFRespuesta(ByVal IdFormato As String, ByVal Control As String, ByVal TipoError As Integer, ByVal PTID As String, ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VALIDACION_FORMATO_DETALLE, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@Control", Control)
        da.SelectCommand.Parameters.AddWithValue("@TipoError", TipoError)
        da.SelectCommand.Parameters.AddWithValue("@PTID", PTID)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Takes format and TipoError only, so it is not narrowed to a single control.
    ''' </summary>
    Public Function GetValidacionF(ByVal IdFormato As String, ByVal TipoError As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VALIDACION_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@TipoError", TipoError)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Takes no parameters. Each call runs the procedure again and returns a new DataTable, and
    ''' nothing is cached between calls.
    ''' </summary>
    Public Function GetAccion() As DataTable
        Dim da As New SqlDataAdapter(spSPS_ACCIONRESPUESTA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function

    Public Function GetParametros(ByVal codigo As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PARAMETROS, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@codigo", codigo)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' IdIdioma is passed as a string, next to the same codigo that GetParametros uses.
    ''' </summary>
    Public Function GetParametrosIdioma(ByVal codigo As Integer, ByVal IdIdioma As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PARAMETROS_IDIOMA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@codigo", codigo)
        da.SelectCommand.Parameters.AddWithValue("@IdIdioma", IdIdioma)
        da.Fill(dt)
        Return dt
    End Function

    Public Function ListarDistritos(ByVal CodigoProvincia As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_DISTRITO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodProv", CodigoProvincia)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' No parameters. Any filtering happens inside the procedure.
    ''' </summary>
    Public Function ListarDistritosLimaExcCallao() As DataTable
        Dim da As New SqlDataAdapter(spSPS_DISTRITO_LIMA_EXC_CALLAO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' No parameters. Each call queries the database again.
    ''' </summary>
    Public Function ListarDepartamentos() As DataTable
        Dim da As New SqlDataAdapter(spSPS_DEPARTAMENTOS, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Same four keys as GetRespuesta, reading spSPS_DETALLE_VALOR. These are the keys that
    ''' InsertarDetalleValor and ActualizarDetalleValor also send.
    ''' </summary>
    Public Function GetRespuestaValor(ByVal IdCabecera As Integer, ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_DETALLE_VALOR, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdCabecera", IdCabecera)
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Takes the local and project pair that GetDuplicadoPTID uses alongside a PTID.
    ''' </summary>
    Public Function GetListarIdsLibres(ByVal CodigoLocal As Integer, ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTAR_PTIDS_LIBRE, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Reads by the four keys InsertarDetalle writes with. An empty table means no row was selected
    ''' for them.
    ''' </summary>
    Public Function GetRespuesta(ByVal IdCabecera As Integer, ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_DETALLE, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdCabecera", IdCabecera)
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        da.Fill(dt)
        Return dt
    End Function

End Class
