' Wraps a set of SQL Server stored procedures that read and change question records, their
' placement in sections of a format, and related lookup lists. Read methods fill a new DataTable
' through a SqlDataAdapter. Write methods open the connection, run one procedure inside a local
' transaction, commit, close, and report the affected row count or -1. All methods share the one
' connection held by the instance. Errors are caught and turned into sentinel return values, not
' thrown to the caller.
Imports System.Data.SqlClient
Imports System.Configuration
Public Class CDPregunta
    ''' <summary>
    ''' The connection string is read from the eConnectionString app setting each time an instance
    ''' is constructed, so a setting change reaches only instances created afterwards.
    ''' </summary>
    Dim Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    ''' <summary>
    ''' This single connection is shared by every method of the instance. Write methods open and
    ''' close it explicitly. The adapters in read methods open it and close it again themselves when
    ''' they find it closed.
    ''' </summary>
    Dim cn As New SqlConnection(Conn)

    ''' <summary>
    ''' Each constant names the stored procedure one public method calls. Changing a value redirects
    ''' that method without touching its parameter list.
    ''' </summary>
    Const spSPS_PREGUNTA_SECCION_ADMIN As String = "SPS_PREGUNTA_SECCION_ADMIN"
    Const spSPS_PREGUNTA_SECCION As String = "SPS_PREGUNTA_SECCION"
    Const spSPD_PREGUNTA_SECCION As String = "SPD_PREGUNTA_SECCION"
    Const spSPU_PREGUNTA_SECCION As String = "SPU_PREGUNTA_SECCION"
    Const spSPS_PREGUNTA As String = "SPS_PREGUNTA"
    Const spSPS_OPCION_RESPUESTA As String = "SPS_OPCION_RESPUESTA"
    Const spSPS_NEMOTECNICO_PREGUNTA As String = "SPS_NEMOTECNICO_PREGUNTA"
    Const spSPS_PREGUNTA_UNICA As String = "SPS_PREGUNTA_UNICA"
    Const spSPI_PREGUNTA As String = "SPI_PREGUNTA"
    Const spSPU_PREGUNTA As String = "SPU_PREGUNTA"
    Const spSPI_COPIA_PREGUNTA As String = "SPI_COPIA_PREGUNTA"
    Const spSPS_PREGUNTA_TODOS_FORMATO As String = "SPS_PREGUNTA_TODOS_FORMATO"
    Const spSPS_PREGUNTA_TODOS_FORMATOX As String = "SPS_PREGUNTA_TODOS_FORMATOX"
    Const spSPS_GENERO_FORMATO As String = "SPS_GENERO_FORMATO"
    ''' <summary>
    ''' Returns the rows SPS_GENERO_FORMATO yields for the given PTID and project code. AddWithValue
    ''' infers the SQL types from the .NET values: String becomes NVarChar and Integer becomes Int.
    ''' </summary>
    Public Function GetGenero(ByVal PTID As String, ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_GENERO_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@PTID", PTID)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        ' Fill opens the closed connection, reads all rows into dt and closes it again. A database
        ' error here is not caught and propagates to the caller.
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Takes the same Guid argument as GetTodasPreguntasPorFormato but calls the procedure ending
    ''' in X. The choice of method is the only thing that decides which procedure runs.
    ''' </summary>
    Public Function GetTodasPreguntasxFormato(ByVal IdFormato As Guid) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PREGUNTA_TODOS_FORMATOX, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.Fill(dt)
        Return dt
    End Function
    Public Function GetTodasPreguntasPorFormato(ByVal IdFormato As Guid) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PREGUNTA_TODOS_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Runs SPI_COPIA_PREGUNTA with four string ids. Returns the affected row count reported by the
    ''' server, or -1 on any exception. Edit, insert and section methods follow the same open,
    ''' begin, bind, execute, commit, close sequence.
    ''' </summary>
    Public Function CopiarPregunta(ByVal IdPregunta As String, ByVal IdFormatoDestino As String, ByVal IdSeccionDestino As String, ByVal IdUsuario As String) As Integer
        Dim cm As New SqlCommand(spSPI_COPIA_PREGUNTA, cn)
        Dim status As Integer
        Dim trn As SqlTransaction
        Try
            cn.Open()
            trn = cn.BeginTransaction
            cm.Transaction = trn
            cm.CommandType = CommandType.StoredProcedure
            ' Ids travel as VarChar(50) strings here, while the Get methods that take Guid send
            ' them as uniqueidentifier values.
            cm.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 50)).Value = IdPregunta
            cm.Parameters.Add(New SqlParameter("@IdFormatoDestino", SqlDbType.VarChar, 50)).Value = IdFormatoDestino
            cm.Parameters.Add(New SqlParameter("@IdSeccionDestino", SqlDbType.VarChar, 50)).Value = IdSeccionDestino
            cm.Parameters.Add(New SqlParameter("@IdUsuario", SqlDbType.VarChar, 50)).Value = IdUsuario
            cm.Transaction = trn
            ' The command must carry trn, as set above. SqlClient refuses to execute a command
            ' that lacks the pending transaction on its connection.
            status = cm.ExecuteNonQuery()
            trn.Commit()
            cn.Close()

            Return status
        Catch ex As SqlException
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Updates a question through SPU_PREGUNTA. Numeric settings arrive as strings and are sent as
    ''' Int parameters, with an empty string replaced by 0. Returns the affected row count, or -1 on
    ''' failure.
    ''' </summary>
    Public Function EditarPregunta(ByVal IdPregunta As String, _
                                   ByVal Nemotecnico As String, _
                                   ByVal Glosa As String, _
                                   ByVal Instrucciones As String, _
                                   ByVal Obligatorio As Integer, _
                                   ByVal OpcRpta As String, _
                                   ByVal Longitud As String, _
                                   ByVal Decimales As String, _
                                   ByVal Condicional As String, _
                                   ByVal Usuario As String, _
                                   ByVal Personalizado As Integer, _
                                   ByVal NumCol As Integer, _
                                   ByVal Minimo As String, _
                                   ByVal Maximo As String, _
                                   ByVal Steps As String, _
                                   ByVal Escala As String, _
                                   ByVal IdCombo As Integer?) As Integer
        Dim cm As New SqlCommand(spSPU_PREGUNTA, cn)
        Dim status As Integer
        Dim trn As SqlTransaction
        Try
            cn.Open()
            trn = cn.BeginTransaction
            cm.Transaction = trn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 50)).Value = IdPregunta
            cm.Parameters.Add(New SqlParameter("@Nemotecnico", SqlDbType.VarChar, 50)).Value = Nemotecnico
            cm.Parameters.Add(New SqlParameter("@Glosa", SqlDbType.VarChar, 5000)).Value = Glosa
            cm.Parameters.Add(New SqlParameter("@Instrucciones", SqlDbType.VarChar, 8000)).Value = Instrucciones
            cm.Parameters.Add(New SqlParameter("@Obligatorio", SqlDbType.Int, 4)).Value = Obligatorio
            cm.Parameters.Add(New SqlParameter("@OpcRpta", SqlDbType.VarChar, 50)).Value = OpcRpta
            ' IIf evaluates to 0 when Longitud is "" or Nothing, because VB treats Nothing as
            ' equal to "". Otherwise it evaluates to the text itself, which is converted to Int at
            ' execution. For example, "12" becomes 12, while "abc" fails the conversion and the
            ' method returns -1.
            cm.Parameters.Add(New SqlParameter("@Longitud", SqlDbType.Int, 4)).Value = IIf(Longitud = "", 0, Longitud)
            cm.Parameters.Add(New SqlParameter("@Decimales", SqlDbType.Int, 4)).Value = IIf(Decimales = "", 0, Decimales)
            cm.Parameters.Add(New SqlParameter("@Condicional", SqlDbType.VarChar, 8000)).Value = Condicional
            ' Usuario is declared VarChar(10), narrower than the 50 used for the id parameters.
            cm.Parameters.Add(New SqlParameter("@Usuario", SqlDbType.VarChar, 10)).Value = Usuario
            cm.Parameters.Add(New SqlParameter("@Personalizado", SqlDbType.Int, 4)).Value = Personalizado
            cm.Parameters.Add(New SqlParameter("@NumCol", SqlDbType.Int, 4)).Value = NumCol
            ' Minimo, Maximo and Steps follow the same rule as Longitud: "" becomes 0, and "5" is
            ' sent and converted to 5.
            cm.Parameters.Add(New SqlParameter("@Minimo", SqlDbType.Int, 4)).Value = IIf(Minimo = "", 0, Minimo)
            cm.Parameters.Add(New SqlParameter("@Maximo", SqlDbType.Int, 4)).Value = IIf(Maximo = "", 0, Maximo)
            cm.Parameters.Add(New SqlParameter("@Steps", SqlDbType.Int, 4)).Value = IIf(Steps = "", 0, Steps)
            cm.Parameters.Add(New SqlParameter("@Escala", SqlDbType.VarChar, 2000)).Value = Escala
            ' A Nothing IdCombo is sent as SQL NULL, while a value such as 3 is sent as 3. Unlike
            ' the string fields, an absent combo is never turned into 0.
            cm.Parameters.Add(New SqlParameter("@IdCombo", SqlDbType.Int, 4)).Value = IIf(IdCombo.HasValue, IdCombo, DBNull.Value)

            cm.Transaction = trn
            status = cm.ExecuteNonQuery()
            trn.Commit()
            cn.Close()

            Return status
        Catch ex As SqlException
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function
    Public Function GetPregunta(ByVal IdPregunta As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PREGUNTA_UNICA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Inserts a question through SPI_PREGUNTA. It differs from EditarPregunta by taking the
    ''' format, section and image path instead of the question id, and by listing its parameters in
    ''' another order. That order is harmless because stored procedure parameters are matched by
    ''' name.
    ''' </summary>
    Public Function InsertarPregunta(ByVal IdFormato As String, _
                                     ByVal IdSeccion As String, _
                                     ByVal Nemotecnico As String, _
                                     ByVal Glosa As String, _
                                     ByVal Instrucciones As String, _
                                     ByVal Obligatorio As Integer, _
                                     ByVal OpcRpta As String, _
                                     ByVal NumCol As Integer, _
                                     ByVal Longitud As String, _
                                     ByVal Decimales As String, _
                                     ByVal RutaImagen As String, _
                                     ByVal Usuario As String, _
                                     ByVal Condicional As String, _
                                     ByVal Personalizado As Integer, _
                                     ByVal Minimo As String, _
                                     ByVal Maximo As String, _
                                     ByVal Steps As String, _
                                     ByVal Escala As String, _
                                     ByVal IdCombo As Integer?) As Integer
        Dim cm As New SqlCommand(spSPI_PREGUNTA, cn)
        Dim status As Integer
        Dim trn As SqlTransaction
        Try
            cn.Open()
            trn = cn.BeginTransaction
            cm.Transaction = trn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cm.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = IdSeccion
            cm.Parameters.Add(New SqlParameter("@Nemotecnico", SqlDbType.VarChar, 50)).Value = Nemotecnico
            cm.Parameters.Add(New SqlParameter("@Glosa", SqlDbType.VarChar, 5000)).Value = Glosa
            cm.Parameters.Add(New SqlParameter("@Instrucciones", SqlDbType.VarChar, 8000)).Value = Instrucciones
            cm.Parameters.Add(New SqlParameter("@Obligatorio", SqlDbType.Int, 4)).Value = Obligatorio
            cm.Parameters.Add(New SqlParameter("@OpcRpta", SqlDbType.VarChar, 50)).Value = OpcRpta
            cm.Parameters.Add(New SqlParameter("@NumCol", SqlDbType.Int, 4)).Value = NumCol
            cm.Parameters.Add(New SqlParameter("@Longitud", SqlDbType.Int, 4)).Value = IIf(Longitud = "", 0, Longitud)
            cm.Parameters.Add(New SqlParameter("@Decimales", SqlDbType.Int, 4)).Value = IIf(Decimales = "", 0, Decimales)
            ' An empty image path is stored as NULL rather than as an empty string. This differs
            ' from the numeric fields, where empty becomes 0.
            cm.Parameters.Add(New SqlParameter("@RutaImagen", SqlDbType.VarChar, 250)).Value = IIf(RutaImagen = "", DBNull.Value, RutaImagen)
            cm.Parameters.Add(New SqlParameter("@Usuario", SqlDbType.VarChar, 10)).Value = Usuario
            cm.Parameters.Add(New SqlParameter("@Condicional", SqlDbType.VarChar, 8000)).Value = Condicional
            cm.Parameters.Add(New SqlParameter("@Personalizado", SqlDbType.Int, 4)).Value = Personalizado
            cm.Parameters.Add(New SqlParameter("@Minimo", SqlDbType.Int, 4)).Value = IIf(Minimo = "", 0, Minimo)
            cm.Parameters.Add(New SqlParameter("@Maximo", SqlDbType.Int, 4)).Value = IIf(Maximo = "", 0, Maximo)
            cm.Parameters.Add(New SqlParameter("@Steps", SqlDbType.Int, 4)).Value = IIf(Steps = "", 0, Steps)
            cm.Parameters.Add(New SqlParameter("@Escala", SqlDbType.VarChar, 2000)).Value = Escala
            ' Same null handling as in EditarPregunta: no IdCombo becomes NULL.
            cm.Parameters.Add(New SqlParameter("@IdCombo", SqlDbType.Int, 4)).Value = IIf(IdCombo.HasValue, IdCombo, DBNull.Value)
            cm.Transaction = trn
            status = cm.ExecuteNonQuery()
            trn.Commit()
            cn.Close()

            Return status
        Catch ex As SqlException
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns, as a string, the single value SPS_NEMOTECNICO_PREGUNTA yields for a format. It
    ''' returns "-1" when the call or the conversion fails. The read runs inside a transaction that
    ''' is committed before returning.
    ''' </summary>
    Public Function ObtenerNemotecnico(ByVal IdFormato As String) As String
        Dim cm As New SqlCommand(spSPS_NEMOTECNICO_PREGUNTA, cn)
        Dim ultimoNemo As String
        Dim trn As SqlTransaction
        Try
            cn.Open()
            trn = cn.BeginTransaction
            cm.Transaction = trn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cm.Transaction = trn
            ' ExecuteScalar yields only the first column of the first row. A DBNull there cannot
            ' be converted by CStr, so that case ends in the catch and returns "-1".
            ultimoNemo = CStr(cm.ExecuteScalar)
            trn.Commit()
            cn.Close()

            Return ultimoNemo
        Catch ex As SqlException
            Dim msg As String = ex.Message.ToString
            cn.Close()
            ' The failure sentinel is the string "-1", so callers must compare text, not an
            ' integer.
            Return "-1"
        Catch ex As Exception
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return "-1"
        End Try
    End Function
    ''' <summary>
    ''' Returns the answer-option list from SPS_OPCION_RESPUESTA. The procedure takes no parameters.
    ''' </summary>
    Public Function GetOpcionRespuesta() As DataTable
        Dim da As New SqlDataAdapter(spSPS_OPCION_RESPUESTA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function
    Public Function GetPreguntas(ByVal nombre As String, ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PREGUNTA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@TextoBuscar", nombre)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Sends a format, section, question and Orden to SPU_PREGUNTA_SECCION inside a transaction. It
    ''' returns the affected row count, or -1 if any step throws.
    ''' </summary>
    Public Function EditarPreguntaSeccion(ByVal idFormato As String, ByVal idSeccion As String, ByVal idPregunta As String, ByVal Orden As Integer) As Integer
        Dim cm As New SqlCommand(spSPU_PREGUNTA_SECCION, cn)
        Dim status As Integer
        Dim trn As SqlTransaction
        Try
            cn.Open()
            trn = cn.BeginTransaction
            cm.Transaction = trn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = idFormato
            cm.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = idSeccion
            cm.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 50)).Value = idPregunta
            cm.Parameters.Add(New SqlParameter("@Orden", SqlDbType.Int, 4)).Value = Orden
            cm.Transaction = trn
            status = cm.ExecuteNonQuery()
            trn.Commit()
            cn.Close()

            Return status
        Catch ex As SqlException
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Calls SPD_PREGUNTA_SECCION with the format, section and question ids. The return follows the
    ''' same rule: the affected row count, or -1 on any exception.
    ''' </summary>
    Public Function EliminarPreguntaSeccion(ByVal idFormato As String, ByVal idSeccion As String, ByVal idPregunta As String) As Integer
        Dim cm As New SqlCommand(spSPD_PREGUNTA_SECCION, cn)
        Dim status As Integer
        Dim trn As SqlTransaction
        Try
            cn.Open()
            trn = cn.BeginTransaction
            cm.Transaction = trn
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = idFormato
            cm.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = idSeccion
            cm.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 50)).Value = idPregunta
            cm.Transaction = trn
            status = cm.ExecuteNonQuery()
            trn.Commit()
            cn.Close()

            Return status
        Catch ex As SqlException
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Ids are passed as strings, so AddWithValue sends them as NVarChar. The Admin variant below
    ''' passes Guid values, which are sent as uniqueidentifier.
    ''' </summary>
    Public Function GetPreguntasPorSeccion(ByVal IdFormato As String, ByVal IdSeccion As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PREGUNTA_SECCION, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Same inputs as GetPreguntasPorSeccion but typed as Guid and sent to the ADMIN procedure. An
    ''' invalid id therefore has to be rejected by the caller while building the Guid, before this
    ''' method runs.
    ''' </summary>
    Public Function GetPreguntasPorSeccionAdmin(ByVal IdFormato As Guid, ByVal IdSeccion As Guid) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PREGUNTA_SECCION_ADMIN, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        da.Fill(dt)
        Return dt
    End Function
End Class
