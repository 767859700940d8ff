' Wraps the SQL Server stored procedures that maintain formatos, their secciones and preguntas,
' simple and conditional saltos, validations, CRF status texts, per-visit format routes and
' cabecera records, each behind one method of a single data-access class. Read methods build a
' SqlDataAdapter on the shared connection, let Fill open and close it, and return the result as a
' DataTable, passing any exception on to the caller. Write methods open the same connection, run
' one procedure inside a local transaction, commit, close, and return the count from
' ExecuteNonQuery (or ExecuteScalar in one case), turning any exception into -1. Because every
' method uses the one SqlConnection held by the instance, calls on one instance have to run one
' after another.
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Each Private Const below holds the exact stored-procedure name that one or more methods pass as
''' command text, so the name used in the database can be changed by editing its constant alone.
''' </summary>
Public Class CDFormato
    ''' <summary>
    ''' Read once per instance, when the field initialisers run, from the appSettings key
    ''' "eConnectionString". If the key is absent, Conn is Nothing and the connection gets no
    ''' connection string, so the first Open or Fill throws InvalidOperationException: write methods
    ''' turn that into -1 and read methods pass it to the caller.
    ''' </summary>
    Private Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    ''' <summary>
    ''' One connection per instance, shared by every method. Write methods call Open and Close on it
    ''' directly. Fill opens it only if it is closed and then restores the state it found. If a
    ''' write method starts while cn is already open, Open throws, the catch closes cn and the
    ''' method returns -1, so calls on one instance must not overlap.
    ''' </summary>
    Private cn As New SqlConnection(Conn)

#Region "SECCION"
    ''' <summary>
    ''' The constants in this region are used by the route, CRF-text, formato-by-project,
    ''' formato-delete and seccion methods further down, not only by seccion code.
    ''' </summary>
    Private Const spSPS_RUTAFORMATO As String = "SPS_RUTAFORMATO"
    Private Const spSPS_RUTAFORMATO_EXCEPT_FORMATO As String = "SPS_RUTAFORMATO_EXCEPT_FORMATO"
    Private Const spSPI_RUTAFORMATO As String = "SPI_RUTAFORMATO"
    Private Const spSPD_RUTAFORMATO As String = "SPD_RUTAFORMATO"
    Private Const spSPI_TEXTO_ESTADO_CRF As String = "SPI_TEXTO_ESTADO_CRF"
    Private Const spSPS_TEXTO_ESTADO_CRF As String = "SPS_TEXTO_ESTADO_CRF"
    Private Const spSPS_FORMATO_PROYECTO As String = "SPS_FORMATO_PROYECTO"
    Private Const spSPD_ELIMINAR_FORMATO As String = "SPD_ELIMINAR_FORMATO"

    ''' <summary>
    ''' Seccion procedures: SPS_SECCION reads one seccion by formato and seccion id, and
    ''' SPS_SECCION_FORMATO lists all secciones of a formato.
    ''' </summary>
    Private Const spSPS_SECCION As String = "SPS_SECCION"
    Private Const spSPS_SECCION_FORMATO As String = "SPS_SECCION_FORMATO"
    Private Const spSPI_SECCION As String = "SPI_SECCION"
    Private Const spSPU_SECCION As String = "SPU_SECCION"
    Private Const spSPD_SECCION As String = "SPD_SECCION"
#End Region

#Region "Formato"
    Private Const spSPS_LISTAR_IDIOMA As String = "SPS_LISTAR_IDIOMA"
    Private Const spSPS_LISTAR_TIPO_FORMATO As String = "SPS_LISTAR_TIPO_FORMATO"
    Private Const spSPI_FORMATO As String = "SPI_FORMATO"
    Private Const spSPS_FORMATO_UNICO As String = "SPS_FORMATO_UNICO"
    Private Const spSPU_FORMATO As String = "SPU_FORMATO"

#End Region

#Region "PREGUNTA"
    ''' <summary>
    ''' SPI_COPIA_SECCION sits in this region but is called by CopiarSeccion in the seccion region
    ''' of the methods.
    ''' </summary>
    Private Const spSPS_LISTA_PREGUNTAS As String = "SPS_LISTA_PREGUNTAS"
    Private Const spSPS_CALCULO_RESPUESTA As String = "SPS_CALCULO_RESPUESTA"
    Private Const spSPS_LISTA_PREGUNTAS_CALCULO As String = "SPS_LISTA_PREGUNTAS_CALCULO"
    Private Const spSPS_NRO_PREGUNTA_OTRO As String = "SPS_NRO_PREGUNTA_OTRO"
    Private Const spSPI_COPIA_SECCION As String = "SPI_COPIA_SECCION"
#End Region

    ''' <summary>
    ''' Constants outside any region, used by the visit listing, the export-status update and the
    ''' two cabecera deletes.
    ''' </summary>
    Private Const spSPS_FORMATO_X_PROYECTO_X_VISITA As String = "SPS_FORMATO_X_PROYECTO_X_VISITA"
    Private Const spSPU_ESTADO_EXPORTACION As String = "SPU_ESTADO_EXPORTACION"
    Private Const spSPD_CABECERA As String = "SPD_CABECERA"
    Private Const spSPD_CABECERA_PTID As String = "SPD_CABECERA_PTID"

#Region "FUNCION"
    Private Const spSPS_FECHA_PRIMER_REG As String = "SPS_FECHA_PRIMER_REG"
    Private Const spSPS_CABECERA_SECUENCIA_SEARCH As String = "SPS_CABECERA_SECUENCIA_SEARCH"
    Private Const spSPS_IDFORMATO_TRANSVERSAL As String = "SPS_IDFORMATO_TRANSVERSAL"
    Private Const spSPS_LABEL_TRANSVERSAL As String = "SPS_LABEL_TRANSVERSAL"

    ''' <summary>
    ''' The DETALLE_ACCION procedures back the simple-salto methods, which take Guid ids. The
    ''' SALTO_CONDICIONAL procedures back the conditional-salto methods, which take string ids plus
    ''' an IdOrden.
    ''' </summary>
    Private Const spSPS_DETALLE_ACCION As String = "SPS_DETALLE_ACCION"
    Private Const spSPI_DETALLE_ACCION As String = "SPI_DETALLE_ACCION"
    Private Const spSPD_DETALLE_ACCION As String = "SPD_DETALLE_ACCION"
    Private Const spSPS_DETALLE_ACCION_VALOR As String = "SPS_DETALLE_ACCION_VALOR"
    Private Const spSPS_LISTA_SALTO_CONDICIONAL As String = "SPS_LISTA_SALTO_CONDICIONAL"
    Private Const spSPI_SALTO_CONDICIONAL As String = "SPI_SALTO_CONDICIONAL"
    Private Const spSPI_SALTO_CONDICIONAL_PREGUNTA As String = "SPI_SALTO_CONDICIONAL_PREGUNTA"
    Private Const spSPD_SALTO_CONDICIONAL As String = "SPD_SALTO_CONDICIONAL"
    Private Const spSPU_SALTO_CONDICIONAL As String = "SPU_SALTO_CONDICIONAL"
    Private Const spSPS_LISTA_PREGUNTAS_SALTO_CONDICIONAL As String = "SPS_LISTA_PREGUNTAS_SALTO_CONDICIONAL"
    Private Const spSPD_SALTO_CONDICIONAL_PREGUNTA As String = "SPD_SALTO_CONDICIONAL_PREGUNTA"
    Private Const spSPS_SALTO_CONDICIONAL As String = "SPS_SALTO_CONDICIONAL"
    Private Const spSPS_VARIABLES_TEXTO As String = "SPS_VARIABLES_TEXTO"
    Private Const spSPS_FORMATO_PROYECTO2 As String = "SPS_FORMATO_PROYECTO2"
    Private Const spSPS_VALIDACION_FORMATO As String = "SPS_VALIDACION_FORMATO"
    Private Const spSPD_VALIDACION_FORMATO As String = "SPD_VALIDACION_FORMATO"
    ''' <summary>
    ''' The constant's name ends in TEST while the procedure it names ends in TEST1; search the
    ''' database for the value, not the constant name.
    ''' </summary>
    Private Const spSPS_FORMULARIOS_TEST As String = "SPS_FORMULARIOS_TEST1"

#End Region

    ''' <summary>
    ''' Lists formularios for the user code usu. Like every DataTable getter here, it creates a new
    ''' adapter and table on each call, runs no transaction, and lets a SqlException or connection
    ''' error reach the caller. A procedure that returns no rows gives a table with its columns but
    ''' no rows.
    ''' </summary>
    Public Function FormulariosTest(ByVal usu As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_FORMULARIOS_TEST, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@usu", usu)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the validation rows of one formato for the given TipoError. The integer is passed
    ''' through unchanged, so its meaning is set entirely by SPS_VALIDACION_FORMATO.
    ''' </summary>
    Public Function GetValidacionFormato(ByVal IdFormato As String, ByVal TipoError As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VALIDACION_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@TipoError", TipoError)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Deletes a validation entry identified by formato, control name and Tipo. It follows the
    ''' write pattern used throughout: open cn, begin a transaction, execute, commit, close and
    ''' return the affected-row count. ExecuteNonQuery also reports -1 when the procedure suppresses
    ''' row counts (SET NOCOUNT ON), so a -1 from this method does not by itself show that an
    ''' exception occurred.
    ''' </summary>
    Public Function EliminarValidacionFormato(ByVal IdFormato As String, ByVal Control As String, ByVal Tipo As Integer) As Integer
        Dim cmd As New SqlCommand(spSPD_VALIDACION_FORMATO, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            ' A SqlCommand on a connection with a pending local transaction must have its
            ' Transaction set, otherwise ExecuteNonQuery throws InvalidOperationException, so this
            ' assignment has to come before the command runs.
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            ' Declared sizes cap what is sent: a longer string is cut to Size characters before it
            ' reaches the procedure, so a 45-character IdFormato would arrive as its first 40
            ' characters.
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Control", SqlDbType.VarChar, 50)).Value = Control
            cmd.Parameters.Add(New SqlParameter("@Tipo", SqlDbType.Int, 4)).Value = Tipo

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            ' Commit runs only after ExecuteNonQuery returns. On an exception the catch blocks
            ' close cn without committing, and closing a SqlConnection rolls back its pending
            ' transaction, so a failed call leaves no partial change made through this command.
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try

    End Function

    Public Function GetFormatos2(ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_FORMATO_PROYECTO2, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Returns text variables for one formato and seccion; both ids are plain strings sent as
    ''' NVarChar.
    ''' </summary>
    Public Function GetVariablesTexto(ByVal idFormato As String, ByVal idSeccion As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VARIABLES_TEXTO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", idFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", idSeccion)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Narrows the conditional-salto lookup of GetSaltoCondicional from formato and seccion down to
    ''' a single pregunta, using a different procedure.
    ''' </summary>
    Public Function GetSaltoCondicionalIndividual(ByVal idFormato As String, ByVal idSeccion As String, ByVal idPregunta As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_SALTO_CONDICIONAL, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", idFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", idSeccion)
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", idPregunta)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Deletes a conditional-salto pregunta entry. The four arguments here, formato, seccion,
    ''' pregunta and IdOrden, are the same key that GetPreguntasSaltoCondicional reads and
    ''' EditarSaltoCondicional updates.
    ''' </summary>
    Public Function EliminarSaltoCondicionalPregunta(ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String, ByVal IdOrden As Integer) As Integer
        Dim cmd As New SqlCommand(spSPD_SALTO_CONDICIONAL_PREGUNTA, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 40)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 40)).Value = IdPregunta
            ' IdOrden goes as Int; the size 4 is ignored for fixed-length SqlDbType.Int.
            cmd.Parameters.Add(New SqlParameter("@IdOrden", SqlDbType.Int, 4)).Value = IdOrden

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Lists the preguntas attached to one conditional salto, keyed by the same four values that
    ''' EditarSaltoCondicional and the two delete methods take, so rows read here can be passed
    ''' straight back to them.
    ''' </summary>
    Public Function GetPreguntasSaltoCondicional(ByVal idFormato As String, ByVal idSeccion As String, ByVal idPregunta As String, ByVal idOrden As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTA_PREGUNTAS_SALTO_CONDICIONAL, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", idFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", idSeccion)
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", idPregunta)
        da.SelectCommand.Parameters.AddWithValue("@IdOrden", idOrden)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Updates one conditional salto, addressed by formato, seccion, pregunta and IdOrden, with a
    ''' new Expresion, target pregunta and Finalizar value. It returns the affected-row count, or -1
    ''' on any exception.
    ''' </summary>
    Public Function EditarSaltoCondicional(ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String, ByVal IdOrden As Integer, ByVal Expresion As String, ByVal IdPreguntaDestino As String, ByVal Finalizar As Integer) As Integer
        Dim cmd As New SqlCommand(spSPU_SALTO_CONDICIONAL, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 40)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 40)).Value = IdPregunta
            cmd.Parameters.Add(New SqlParameter("@IdOrden", SqlDbType.Int, 4)).Value = IdOrden
            ' Expresion is capped at 200 characters; a 210-character expression would reach the
            ' procedure cut after its 200th character.
            cmd.Parameters.Add(New SqlParameter("@Expresion", SqlDbType.VarChar, 200)).Value = Expresion
            cmd.Parameters.Add(New SqlParameter("@IdPreguntaDestino", SqlDbType.VarChar, 40)).Value = IdPreguntaDestino
            ' Finalizar is sent as whatever integer the caller gives; this code does not restrict
            ' it to particular values.
            cmd.Parameters.Add(New SqlParameter("@Finalizar", SqlDbType.Int, 4)).Value = Finalizar

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Deletes a conditional salto by the same four-part key EditarSaltoCondicional uses. Whether
    ''' the linked pregunta rows go with it depends on SPD_SALTO_CONDICIONAL, not on this method.
    ''' </summary>
    Public Function EliminarSaltoCondicional(ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String, ByVal IdOrden As Integer) As Integer
        Dim cmd As New SqlCommand(spSPD_SALTO_CONDICIONAL, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 40)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 40)).Value = IdPregunta
            cmd.Parameters.Add(New SqlParameter("@IdOrden", SqlDbType.Int, 4)).Value = IdOrden

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Adds a pregunta to a conditional salto. Proyecto, GrupoEtapaOrigen, EtapaOrigen and
    ''' IdFormatoOrigen are optional, and the caller marks an absent one with -1 (or an empty string
    ''' for IdFormatoOrigen); these go to the procedure as NULL.
    ''' </summary>
    Public Function InsertarSaltoCondicionalPregunta(ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String, ByVal IdOrden As Integer, ByVal IdPreguntaCondicional As String, ByVal IdNemotecnico As String, ByVal Proyecto As Integer, ByVal GrupoEtapaOrigen As Integer, ByVal EtapaOrigen As Integer, ByVal IdFormatoOrigen As String) As Integer
        Dim cmd As New SqlCommand(spSPI_SALTO_CONDICIONAL_PREGUNTA, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 40)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 40)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 40)).Value = IdPregunta
            cmd.Parameters.Add(New SqlParameter("@IdOrden", SqlDbType.Int, 4)).Value = IdOrden
            ' This id is sized 50, unlike the 40 used for the other ids in this call, and
            ' IdNemotecnico is capped at 30.
            cmd.Parameters.Add(New SqlParameter("@IdPreguntaCondicional", SqlDbType.VarChar, 50)).Value = IdPreguntaCondicional
            cmd.Parameters.Add(New SqlParameter("@IdNemotecnico", SqlDbType.VarChar, 30)).Value = IdNemotecnico
            ' IIf evaluates both branches and returns Object, so Value receives either DBNull or
            ' the boxed Integer. Proyecto = -1 sends NULL and Proyecto = 12 sends 12; 0 is sent as
            ' 0, not NULL.
            cmd.Parameters.Add(New SqlParameter("@Proyecto", SqlDbType.Int)).Value = IIf(Proyecto = -1, DBNull.Value, Proyecto)
            cmd.Parameters.Add(New SqlParameter("@GrupoEtapaOrigen", SqlDbType.Int)).Value = IIf(GrupoEtapaOrigen = -1, DBNull.Value, GrupoEtapaOrigen)
            cmd.Parameters.Add(New SqlParameter("@EtapaOrigen", SqlDbType.Int)).Value = IIf(EtapaOrigen = -1, DBNull.Value, EtapaOrigen)
            ' The same sentinel rule for the string: an empty IdFormatoOrigen is sent as NULL, and
            ' any other value is sent as text capped at 40 characters.
            cmd.Parameters.Add(New SqlParameter("@IdFormatoOrigen", SqlDbType.VarChar, 40)).Value = IIf(IdFormatoOrigen = "", DBNull.Value, IdFormatoOrigen)

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Creates a conditional salto by running the insert procedure through Fill rather than
    ''' ExecuteNonQuery, so it returns whatever result set SPI_SALTO_CONDICIONAL selects. Unlike the
    ''' other writes it opens no transaction here and does not catch, so errors reach the caller. It
    ''' takes no IdOrden, unlike the edit and delete methods.
    ''' </summary>
    Public Function InsertarSaltoCondicional(ByVal IdFormato As String, ByVal IdSeccion As String, ByVal IdPregunta As String, ByVal Expresion As String, ByVal IdPreguntaDestino As String, ByVal Finalizar As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPI_SALTO_CONDICIONAL, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        da.SelectCommand.Parameters.AddWithValue("@Expresion", Expresion)
        da.SelectCommand.Parameters.AddWithValue("@IdPreguntaDestino", IdPreguntaDestino)
        da.SelectCommand.Parameters.AddWithValue("@Finalizar", Finalizar)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Lists every conditional salto of one seccion in one formato; GetSaltoCondicionalIndividual
    ''' narrows the same kind of lookup to one pregunta.
    ''' </summary>
    Public Function GetSaltoCondicional(ByVal idFormato As String, ByVal idSeccion As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTA_SALTO_CONDICIONAL, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", idFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", idSeccion)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Reads the simple salto (action detail) defined for one answer value of a pregunta. The Guid
    ''' ids go through AddWithValue and are sent as UniqueIdentifier, while idValor goes as
    ''' NVarChar.
    ''' </summary>
    Public Function GetSaltoSimplePorValor(ByVal idFormato As Guid, ByVal idSeccion As Guid, ByVal idPregunta As Guid, ByVal idValor As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_DETALLE_ACCION_VALOR, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", idFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", idSeccion)
        da.SelectCommand.Parameters.AddWithValue("@IdPregunta", idPregunta)
        da.SelectCommand.Parameters.AddWithValue("@IdValor", idValor)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Deletes the simple salto for one answer value, keyed by the three Guid ids plus idValor,
    ''' which are the same key GetSaltoSimplePorValor reads.
    ''' </summary>
    Public Function EliminarSaltoSimple(ByVal idFormato As Guid, ByVal idSeccion As Guid, ByVal idPregunta As Guid, ByVal idValor As String) As Integer
        Dim cmd As New SqlCommand(spSPD_DETALLE_ACCION, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.UniqueIdentifier)).Value = idFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.UniqueIdentifier)).Value = idSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.UniqueIdentifier)).Value = idPregunta
            ' IdValor is capped at 10 characters, so a 12-character value is sent as its first 10
            ' and matches as if it were that shorter value.
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = idValor

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Stores a simple salto: when pregunta idPregunta gets value idValor, the destination is
    ''' seccion idSeccionD and pregunta idPreguntaD, together with the Finalizar flag. Guid is a
    ''' value type, so every id argument carries a value and none can be sent as NULL from here.
    ''' </summary>
    Public Function InsertarSaltoSimple(ByVal idFormato As Guid, ByVal idSeccion As Guid, ByVal idPregunta As Guid, ByVal idValor As String, ByVal idSeccionD As Guid, ByVal idPreguntaD As Guid, ByVal Finalizar As Integer) As Integer
        Dim cmd As New SqlCommand(spSPI_DETALLE_ACCION, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.UniqueIdentifier)).Value = idFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.UniqueIdentifier)).Value = idSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.UniqueIdentifier)).Value = idPregunta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = idValor
            cmd.Parameters.Add(New SqlParameter("@IdSeccionD", SqlDbType.UniqueIdentifier)).Value = idSeccionD
            cmd.Parameters.Add(New SqlParameter("@IdPreguntaD", SqlDbType.UniqueIdentifier)).Value = idPreguntaD
            cmd.Parameters.Add(New SqlParameter("@Finalizar", SqlDbType.Int, 4)).Value = Finalizar

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Lists the simple saltos of a seccion, but takes string ids while the other simple-salto
    ''' methods take Guid. A caller holding Guids has to pass them as text, for example with
    ''' ToString.
    ''' </summary>
    Public Function GetSaltoSimple(ByVal idFormato As String, ByVal idSeccion As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_DETALLE_ACCION, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", idFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", idSeccion)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the transversal labels of one formato; the id is sent as NVarChar.
    ''' </summary>
    Public Function GetEtiquetasTransversal(ByVal IdFormato As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LABEL_TRANSVERSAL, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Looks up transversal formato ids for a PTID and a tipo integer, both passed to the procedure
    ''' unchanged.
    ''' </summary>
    Public Function GetIdFormatoTransversal(ByVal PTID As String, ByVal tipo As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_IDFORMATO_TRANSVERSAL, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@PTID", PTID)
        da.SelectCommand.Parameters.AddWithValue("@Tipo", tipo)
        da.Fill(dt)
        Return dt
    End Function
    Public Function ListarRegistroxFormatoxFechas(ByVal IdNemotecnico As String, ByVal strFechaD As Date, ByVal strFechaH As Date, ByVal strPTID As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_CABECERA_SECUENCIA_SEARCH, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormatoNemo", IdNemotecnico)
        ' strFechaD is already a Date. Date.Parse makes it convert implicitly to text in the
        ' current culture and then parse it back, so the value sent is the same Date as long as
        ' that text parses again under the same culture.
        da.SelectCommand.Parameters.AddWithValue("@FechaD", Date.Parse(strFechaD))
        da.SelectCommand.Parameters.AddWithValue("@FechaH", Date.Parse(strFechaH))
        ' The PTID argument is what fills @NumeroSecuencia, so a caller searching by sequence
        ' number passes it here.
        da.SelectCommand.Parameters.AddWithValue("@NumeroSecuencia", strPTID)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the first registration date for a formato nemotecnico as a DataTable, not as a Date;
    ''' the caller reads the value out of the table's rows.
    ''' </summary>
    Public Function ObtenerPrimeraFechaReg(ByVal IdNemo As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_FECHA_PRIMER_REG, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormatoNemo", IdNemo)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Deletes by IdCabecera through SPD_CABECERA_PTID. EliminarCabecera takes the same single
    ''' parameter but calls SPD_CABECERA, so what each removes is decided by its procedure.
    ''' </summary>
    Public Function EliminarCabeceraPTID(ByVal IdCabecera As Integer) As Integer
        Dim cmd As New SqlCommand(spSPD_CABECERA_PTID, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes by IdCabecera through SPD_CABECERA, committing on success and returning -1 on any
    ''' exception.
    ''' </summary>
    Public Function EliminarCabecera(ByVal IdCabecera As Integer) As Integer
        Dim cmd As New SqlCommand(spSPD_CABECERA, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates the export state of one cabecera; the new state is not passed in, so
    ''' SPU_ESTADO_EXPORTACION decides what value is written.
    ''' </summary>
    Public Function ActualizarEstadoExportacion(ByVal IdCabecera As Integer) As Integer
        Dim cmd As New SqlCommand(spSPU_ESTADO_EXPORTACION, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCabecera", SqlDbType.Int, 4)).Value = IdCabecera
            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    Public Function GetFormatoProyectoVisita(ByVal CodigoLocal As Integer, ByVal CodigoProyecto As Integer, ByVal Sexo As Integer, ByVal PTID As String, ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer, ByVal CodigoUsuario As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_FORMATO_X_PROYECTO_X_VISITA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@Sexo", Sexo)
        da.SelectCommand.Parameters.AddWithValue("@HC", PTID)
        da.SelectCommand.Parameters.AddWithValue("@CodigoGrupoVisita", CodigoGrupoVisita)
        da.SelectCommand.Parameters.AddWithValue("@CodigoVisita", CodigoVisita)
        da.SelectCommand.Parameters.AddWithValue("@Usuario", CodigoUsuario)
        da.Fill(dt)
        Return dt
    End Function
#Region "SECCION"
    ''' <summary>
    ''' Copies one seccion from a source formato to a destination formato in a single procedure call
    ''' inside a transaction. ExecuteNonQuery adds up rows from all statements the procedure runs,
    ''' so the returned count can exceed one for a single seccion.
    ''' </summary>
    Public Function CopiarSeccion(ByVal IdSeccion As String, ByVal IdFormatoOrigen As String, ByVal IdFormatoDestino As String) As Integer
        Dim cmd As New SqlCommand(spSPI_COPIA_SECCION, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdFormatoOrigen", SqlDbType.VarChar, 50)).Value = IdFormatoOrigen
            cmd.Parameters.Add(New SqlParameter("@IdFormatoDestino", SqlDbType.VarChar, 50)).Value = IdFormatoDestino

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try

    End Function


#End Region

#Region "PREGUNTA"
    ''' <summary>
    ''' Fetches a question number through ExecuteScalar inside the usual transaction, although it
    ''' only reads. It returns the number, 0 when the procedure yields no value, or -1 on an error.
    ''' </summary>
    Public Function GetNroPreguntaOtroF(ByVal idPregunta As String) As Integer
        Dim cmd As New SqlCommand(spSPS_NRO_PREGUNTA_OTRO, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.VarChar, 50)).Value = idPregunta

            cmd.Transaction = trn
            ' ExecuteScalar returns Object, which converts implicitly to Integer. With no row it
            ' returns Nothing, which becomes 0; a DBNull or non-numeric value throws
            ' InvalidCastException, which the catch turns into -1.
            Dim nroPregunta As Integer = cmd.ExecuteScalar
            trn.Commit()
            cn.Close()
            Return nroPregunta
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function
    Public Function GetPreguntasCalculo(ByVal idFormato As String, ByVal idSeccion As String, ByVal idPregunta As String, ByVal idOrden As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTA_PREGUNTAS_CALCULO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", idFormato)
        da.SelectCommand.Parameters.AddWithValue("@idSeccion", idSeccion)
        da.SelectCommand.Parameters.AddWithValue("@idPregunta", idPregunta)
        da.SelectCommand.Parameters.AddWithValue("@IdOrden", idOrden)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the calculation defined for one pregunta; it takes the same three ids as
    ''' GetPreguntasCalculo, without IdOrden.
    ''' </summary>
    Public Function GetCalculo(ByVal idFormato As String, ByVal idSeccion As String, ByVal idPregunta As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_CALCULO_RESPUESTA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", idFormato)
        da.SelectCommand.Parameters.AddWithValue("@idSeccion", idSeccion)
        da.SelectCommand.Parameters.AddWithValue("@idPregunta", idPregunta)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Returns every pregunta of one formato in a single table, with no seccion filter.
    ''' </summary>
    Public Function GetListaDePreguntasF(ByVal IdFormato As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTA_PREGUNTAS, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.Fill(dt)
        Return dt
    End Function

#End Region

#Region "FORMATO"
    ''' <summary>
    ''' Updates every editable field of one formato. Estado and Test can only be set here, since
    ''' InsertarFormato does not send them. It returns the affected-row count, or -1 on any
    ''' exception.
    ''' </summary>
    Public Function EditarFormato(ByVal IdFormato As String, ByVal Nemotecnico As String, ByVal Titulo As String, ByVal Descripcion As String, ByVal Instrucciones As String, ByVal TextoFinal As String, ByVal IdTipoDeFormato As String, ByVal IdIdioma As String, ByVal CodigoProyecto As Integer, ByVal Sexo As Integer, ByVal CodigoUsuario As String, ByVal Version As String, ByVal Estado As Integer, ByVal Test As Integer) As Integer
        Dim cmd As New SqlCommand(spSPU_FORMATO, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Nemotecnico", SqlDbType.VarChar, 50)).Value = Nemotecnico
            cmd.Parameters.Add(New SqlParameter("@Titulo", SqlDbType.VarChar, 100)).Value = Titulo
            ' NText parameters carry no size, so Descripcion, Instrucciones and TextoFinal are
            ' sent in full, unlike the size-capped VarChar fields.
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.NText)).Value = Descripcion
            cmd.Parameters.Add(New SqlParameter("@Instrucciones", SqlDbType.NText)).Value = Instrucciones
            cmd.Parameters.Add(New SqlParameter("@TextoFinal", SqlDbType.NText)).Value = TextoFinal
            ' IdTipoDeFormato and IdIdioma are fixed two-character Char values. A one-character
            ' code is padded with a space by the server, and a three-character one is sent as its
            ' first two.
            cmd.Parameters.Add(New SqlParameter("@IdTipoDeFormato", SqlDbType.Char, 2)).Value = IdTipoDeFormato
            cmd.Parameters.Add(New SqlParameter("@IdIdioma", SqlDbType.Char, 2)).Value = IdIdioma
            cmd.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int)).Value = CodigoProyecto
            cmd.Parameters.Add(New SqlParameter("@Sexo", SqlDbType.Int)).Value = Sexo
            ' CodigoUsuario is capped at 10 characters and Version, on the next line, at 5, so a
            ' Version of "1.0.10" would be stored as "1.0.1".
            cmd.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cmd.Parameters.Add(New SqlParameter("@Version", SqlDbType.VarChar, 5)).Value = Version
            cmd.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int)).Value = Estado
            cmd.Parameters.Add(New SqlParameter("@Test", SqlDbType.Int)).Value = Test
            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the row or rows of one formato by id; GetTipoFormato and GetIdioma give the lookup
    ''' lists for its two-character codes.
    ''' </summary>
    Public Function GetFormatoUnico(ByVal IdFormato As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_FORMATO_UNICO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Creates a formato. No IdFormato is sent, so the procedure produces it, and the method
    ''' returns only the affected-row count or -1, not the new id. A caller that needs the id must
    ''' read it back, for example through GetFormatos.
    ''' </summary>
    Public Function InsertarFormato(ByVal Nemotecnico As String, ByVal Titulo As String, ByVal Descripcion As String, ByVal Instrucciones As String, ByVal TextoFinal As String, ByVal IdTipoDeFormato As String, ByVal IdIdioma As String, ByVal CodigoProyecto As Integer, ByVal Sexo As Integer, ByVal CodigoUsuario As String, ByVal Version As String) As Integer
        Dim cmd As New SqlCommand(spSPI_FORMATO, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@Nemotecnico", SqlDbType.VarChar, 50)).Value = Nemotecnico
            cmd.Parameters.Add(New SqlParameter("@Titulo", SqlDbType.VarChar, 100)).Value = Titulo
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.NText)).Value = Descripcion
            cmd.Parameters.Add(New SqlParameter("@Instrucciones", SqlDbType.NText)).Value = Instrucciones
            cmd.Parameters.Add(New SqlParameter("@TextoFinal", SqlDbType.NText)).Value = TextoFinal
            cmd.Parameters.Add(New SqlParameter("@IdTipoDeFormato", SqlDbType.Char, 2)).Value = IdTipoDeFormato
            cmd.Parameters.Add(New SqlParameter("@IdIdioma", SqlDbType.Char, 2)).Value = IdIdioma
            cmd.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int)).Value = CodigoProyecto
            cmd.Parameters.Add(New SqlParameter("@Sexo", SqlDbType.Int)).Value = Sexo
            cmd.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cmd.Parameters.Add(New SqlParameter("@Version", SqlDbType.VarChar, 5)).Value = Version
            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the formato types list. It has no parameters, so the table depends on
    ''' SPS_LISTAR_TIPO_FORMATO alone.
    ''' </summary>
    Public Function GetTipoFormato() As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTAR_TIPO_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the language list for the IdIdioma codes, built the same way as GetTipoFormato.
    ''' </summary>
    Public Function GetIdioma() As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTAR_IDIOMA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function
#End Region

#Region "SECCION"
    ''' <summary>
    ''' Deletes one seccion of a formato, keyed by both ids. It returns the affected-row count, or
    ''' -1 on any exception.
    ''' </summary>
    Public Function EliminarSeccion(ByVal IdFormato As String, ByVal IdSeccion As String) As Integer
        Dim cmd As New SqlCommand(spSPD_SECCION, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = IdSeccion

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates a seccion's Descripcion (capped at 200), Comentario (NText, sent whole) and Orden.
    ''' Keeping Orden values consistent across a formato's secciones is left to the caller and the
    ''' procedure.
    ''' </summary>
    Public Function EditarSeccion(ByVal IdFormato As String, ByVal IdSeccion As String, ByVal Descripcion As String, ByVal Comentario As String, ByVal Orden As Integer) As Integer
        Dim cmd As New SqlCommand(spSPU_SECCION, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.VarChar, 50)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.VarChar, 200)).Value = Descripcion
            cmd.Parameters.Add(New SqlParameter("@Comentario", SqlDbType.NText)).Value = Comentario
            cmd.Parameters.Add(New SqlParameter("@Orden", SqlDbType.Int, 4)).Value = Orden

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds a seccion to a formato. The seccion id is not sent, so the procedure produces it. Orden
    ''' is whatever position the caller supplies, and the method returns only the affected-row
    ''' count.
    ''' </summary>
    Public Function InsertarSeccion(ByVal IdFormato As String, ByVal Descripcion As String, ByVal Comentario As String, ByVal Orden As Integer) As Integer
        Dim cmd As New SqlCommand(spSPI_SECCION, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure


            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 50)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.VarChar, 200)).Value = Descripcion
            cmd.Parameters.Add(New SqlParameter("@Comentario", SqlDbType.NText)).Value = Comentario
            cmd.Parameters.Add(New SqlParameter("@Orden", SqlDbType.Int, 4)).Value = Orden

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Lists all secciones of one formato, the set that GetSeccionUnica narrows to a single
    ''' seccion.
    ''' </summary>
    Public Function GetSeccionPorFormato(ByVal codFormato As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_SECCION_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", codFormato)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Returns one seccion by formato and seccion id, the same key pair EditarSeccion and
    ''' EliminarSeccion take.
    ''' </summary>
    Public Function GetSeccionUnica(ByVal codFormato As String, ByVal codSeccion As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_SECCION, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@IdFormato", codFormato)
        da.SelectCommand.Parameters.AddWithValue("@IdSeccion", codSeccion)
        da.Fill(dt)
        Return dt
    End Function

    Public Function EliminarFormato(ByVal IdFormato As String) As DataTable
        Dim da As New SqlDataAdapter(spSPD_ELIMINAR_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@pIdFormato", IdFormato)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Lists the formatos of one project through SPS_FORMATO_PROYECTO; GetFormatos2 calls the
    ''' variant procedure with the same argument.
    ''' </summary>
    Public Function GetFormatos(ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_FORMATO_PROYECTO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function

    'Traer texto estado del CRF
    Public Function GetTextoEstadoCRF(ByVal CodigoProyecto As Integer, ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer) As DataTable
        ' Reads the status text for one project, visit group and visit. InsertarTextoEstadoCRF
        ' writes to the same three-part key, adding the formato id.
        Dim da As New SqlDataAdapter(spSPS_TEXTO_ESTADO_CRF, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@CodigoGrupoVisita", CodigoGrupoVisita)
        da.SelectCommand.Parameters.AddWithValue("@CodigoVisita", CodigoVisita)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Stores a CRF status text for project, visit group, visit and formato. The formato id is
    ''' sized 60 here, against 40 or 50 elsewhere, and Texto is capped at 300 characters, so longer
    ''' text is cut.
    ''' </summary>
    Public Function InsertarTextoEstadoCRF(ByVal CodigoProyecto As Integer, ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer, ByVal IdFormato As String, ByVal Texto As String) As Integer
        Dim cmd As New SqlCommand(spSPI_TEXTO_ESTADO_CRF, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4)).Value = CodigoProyecto
            cmd.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4)).Value = CodigoGrupoVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoVisita", SqlDbType.Int, 4)).Value = CodigoVisita
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 60)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@Texto", SqlDbType.VarChar, 300)).Value = Texto

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Removes one formato from a route, identified by project, visit group, visit, local, service
    ''' type and formato, the same six values InsertarRutaFormato writes before its user code.
    ''' </summary>
    Public Function EliminarRutaFormato(ByVal CodigoProyecto As Integer, ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer, ByVal CodigoLocal As Integer, ByVal CodigoTipoServicio As Integer, ByVal IdFormato As String) As Integer
        Dim cmd As New SqlCommand(spSPD_RUTAFORMATO, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4)).Value = CodigoProyecto
            cmd.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4)).Value = CodigoGrupoVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoVisita", SqlDbType.Int, 4)).Value = CodigoVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4)).Value = CodigoLocal
            cmd.Parameters.Add(New SqlParameter("@CodigoTipoServicio", SqlDbType.Int, 4)).Value = CodigoTipoServicio
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 60)).Value = IdFormato

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds a formato to the route of a project, visit group, visit, local and service type,
    ''' recording CodigoUsuario, which is capped at 10 characters. Adding the same combination twice
    ''' depends on the procedure and table constraints; a SqlException here would come back as -1.
    ''' </summary>
    Public Function InsertarRutaFormato(ByVal CodigoProyecto As Integer, ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer, ByVal CodigoLocal As Integer, ByVal CodigoTipoServicio As Integer, ByVal IdFormato As String, ByVal CodigoUsuario As String) As Integer
        Dim cmd As New SqlCommand(spSPI_RUTAFORMATO, cn)
        Try
            cn.Open()
            Dim trn As SqlTransaction
            trn = cn.BeginTransaction
            cmd.Transaction = trn
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4)).Value = CodigoProyecto
            cmd.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4)).Value = CodigoGrupoVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoVisita", SqlDbType.Int, 4)).Value = CodigoVisita
            cmd.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4)).Value = CodigoLocal
            cmd.Parameters.Add(New SqlParameter("@CodigoTipoServicio", SqlDbType.Int, 4)).Value = CodigoTipoServicio
            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.VarChar, 60)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario

            cmd.Transaction = trn
            Dim rowsAffected As Integer = cmd.ExecuteNonQuery
            trn.Commit()
            cn.Close()
            Return rowsAffected
        Catch ex As SqlException
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim error_message As String = ex.Message.ToString()
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sends the same five route codes as GetRutaFormato, but to SPS_RUTAFORMATO_EXCEPT_FORMATO, so
    ''' the two tables differ only by what the procedures select.
    ''' </summary>
    Public Function GetRutaFormatoExc(ByVal CodigoProyecto As Integer, ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer, ByVal CodigoLocal As Integer, ByVal CodigoTipoServicio As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_RUTAFORMATO_EXCEPT_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@CodigoGrupoVisita", CodigoGrupoVisita)
        da.SelectCommand.Parameters.AddWithValue("@CodigoVisita", CodigoVisita)
        da.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        da.SelectCommand.Parameters.AddWithValue("@CodigoTipoServicio", CodigoTipoServicio)

        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the formatos currently on the route for the five codes. It pairs with
    ''' InsertarRutaFormato and EliminarRutaFormato, which add the formato id to the same key.
    ''' </summary>
    Public Function GetRutaFormato(ByVal CodigoProyecto As Integer, ByVal CodigoGrupoVisita As Integer, ByVal CodigoVisita As Integer, ByVal CodigoLocal As Integer, ByVal CodigoTipoServicio As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_RUTAFORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        'Add Parameters to SPROC
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@CodigoGrupoVisita", CodigoGrupoVisita)
        da.SelectCommand.Parameters.AddWithValue("@CodigoVisita", CodigoVisita)
        da.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        da.SelectCommand.Parameters.AddWithValue("@CodigoTipoServicio", CodigoTipoServicio)
        da.Fill(dt)
        Return dt
    End Function


#End Region

End Class
