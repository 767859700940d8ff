' Wraps SQL Server stored procedures that read and write etiquetas, their option values, the
' controls stored under each option and hidden-question rows, all over one connection built per
' instance from the eConnectionString app setting. Queries, and the InsertarEtiqueta insert, go
' through a SqlDataAdapter that fills and returns a new DataTable, letting the adapter open and
' close the connection and letting any exception reach the caller. The other writes follow one
' fixed pattern: open, begin a transaction, bind typed parameters, run ExecuteNonQuery, commit,
' close, and return the affected-row count, or -1 after any exception. Each write commits on its
' own, so a sequence such as EliminarControles followed by InsertarControles runs as two
' independent transactions.
Imports System.Data.SqlClient
Imports System.Configuration

Public Class CDEtiqueta

    ''' <summary>
    ''' Read once per instance when the field initializers run; if the key is missing this is
    ''' Nothing, and the first Open or Fill on the connection below fails because no connection
    ''' string was set.
    ''' </summary>
    Private Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    ''' <summary>
    ''' One connection per instance, reused by every method: write methods open and close it
    ''' explicitly around each call, while Fill in the read methods opens and closes it itself when
    ''' it is closed.
    ''' </summary>
    Dim cn As New SqlClient.SqlConnection(Conn)
    ''' <summary>
    ''' Passed as CommandText with CommandType.StoredProcedure, so each string must match a
    ''' procedure name exactly; each constant is used by exactly one method below.
    ''' </summary>
    Const spSPS_ETIQUETA_PREGUNTA = "SPS_ETIQUETA_PREGUNTA"
    Const spSPS_ETIQUETA_OPCIONES = "SPS_ETIQUETA_OPCIONES"
    Const spSPS_ETIQUETA = "SPS_ETIQUETA"
    Const spSPU_ETIQUETA_OPCION = "SPU_ETIQUETA_OPCION"
    Const spSPD_ETIQUETAOPCIONES_CONTROL = "SPD_ETIQUETAOPCIONES_CONTROL"
    Const spSPI_ETIQUETAOPCIONES_CONTROL = "SPI_ETIQUETAOPCIONES_CONTROL"
    Const spSPI_ETIQUETA_OPCION = "SPI_ETIQUETA_OPCION"
    Const spSPI_ETIQUETA = "SPI_ETIQUETA"
    Const spSPD_ETIQUETA_OPCIONES = "SPD_ETIQUETA_OPCIONES"
    Const spSPU_ETIQUETA = "SPU_ETIQUETA"
    Const spSPS_ETIQUETA_UNICA = "SPS_ETIQUETA_UNICA"
    Const spSPS_CONTROLES = "SPS_CONTROLES"
    Const spSPS_OPCION_ETIQUETA_PREGUNTA = "SPS_OPCION_ETIQUETA_PREGUNTA"
    Const spSPS_OPCION_PREGUNTA_OCULTA = "SPS_OPCION_PREGUNTA_OCULTA"
    Const spSPS_COMBO = "SPS_COMBO"
    Const spSPS_SCRIPT = "SPS_SCRIPT"
    Const spSPI_PREGUNTA_OCULTA = "SPI_PREGUNTA_OCULTA"
    Const spSPD_PREGUNTA_OCULTA = "SPD_PREGUNTA_OCULTA"

    ''' <summary>
    ''' Deletes the hidden-question row for one (format, section, question, value) key and returns
    ''' the affected-row count or -1. A -1 can also come from ExecuteNonQuery itself when the
    ''' procedure sets NOCOUNT on, so -1 alone does not prove an exception occurred.
    ''' </summary>
    Public Function EliminarPreguntaOculta(ByVal IdFormato As Guid, ByVal IdSeccion As Guid, ByVal IdPregunta As Guid, ByVal IdValor As String) As Integer
        Dim cmd As New SqlCommand(spSPD_PREGUNTA_OCULTA, cn)
        Dim iResultado As Integer
        Dim sMensaje As String
        Try
            cn.Open()
            ' The transaction starts only after Open succeeds, and the command must carry it in
            ' its Transaction property; SqlClient refuses to run a command on a connection with a
            ' pending local transaction unless the command is enlisted in it.
            Dim tran As SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.UniqueIdentifier)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.UniqueIdentifier)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.UniqueIdentifier)).Value = IdPregunta
            ' VarChar(10): a longer value is cut to ten characters when sent, e.g. "ABCDEFGHIJKL"
            ' arrives as "ABCDEFGHIJ". A Nothing value leaves the parameter unset, which SQL
            ' Server treats as not supplied, so unless the procedure has a default the call fails
            ' and returns -1.
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = IdValor
            cmd.Transaction = tran

            ' Count of rows the procedure reports as affected; zero when it changed nothing, which
            ' is still a successful call.
            iResultado = cmd.ExecuteNonQuery()
            ' Commit is reached only if every step above succeeded; on an exception control jumps
            ' to Catch without committing, and closing the connection there discards the pending
            ' transaction.
            tran.Commit()
            cn.Close()
            Return iResultado
        Catch ex As SqlException
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same write pattern as EliminarPreguntaOculta with an extra Script value. No return type is
    ''' declared, so the Integer result (row count or -1) reaches callers as Object.
    ''' </summary>
    Public Function InsertarPreguntaOculta(ByVal IdFormato As Guid, ByVal IdSeccion As Guid, ByVal IdPregunta As Guid, ByVal IdValor As String, ByVal Script As String)
        Dim cmd As New SqlCommand(spSPI_PREGUNTA_OCULTA, cn)
        Dim iResultado As Integer
        Dim sMensaje As String
        Try
            cn.Open()
            Dim tran As SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdFormato", SqlDbType.UniqueIdentifier)).Value = IdFormato
            cmd.Parameters.Add(New SqlParameter("@IdSeccion", SqlDbType.UniqueIdentifier)).Value = IdSeccion
            cmd.Parameters.Add(New SqlParameter("@IdPregunta", SqlDbType.UniqueIdentifier)).Value = IdPregunta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = IdValor
            ' Script is VarChar(200) here, while InsertarControles sizes its Script parameter at
            ' 100; text past the declared size is cut when sent.
            cmd.Parameters.Add(New SqlParameter("@Script", SqlDbType.VarChar, 200)).Value = Script
            cmd.Transaction = tran

            iResultado = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return iResultado
        Catch ex As SqlException
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Parameterless lookup: Fill opens the closed connection, runs the procedure, loads every
    ''' returned row into a new DataTable and closes the connection again. There is no Try block, so
    ''' a SQL error propagates to the caller instead of becoming -1.
    ''' </summary>
    Public Function GetScripts() As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_SCRIPT, cn)
        Dim Tabla As New DataTable
        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' Same fill pattern as GetScripts, for the combo procedure.
    ''' </summary>
    Public Function GetCombo() As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_COMBO, cn)
        Dim Tabla As New DataTable
        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' AddWithValue infers parameter types from the .NET values, so the three Guid arguments go as
    ''' UniqueIdentifier.
    ''' </summary>
    Public Function GetOpcionesPreguntaOculta(ByVal IdFormato As Guid, ByVal IdSeccion As Guid, ByVal IdPregunta As Guid) As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_OPCION_PREGUNTA_OCULTA, cn)
        Dim Tabla As New DataTable
        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure

        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdFormato", IdFormato)
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdSeccion", IdSeccion)
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' IdPregunta is a String here, so AddWithValue sends it as NVarChar and SQL Server converts it
    ''' to the procedure's parameter type; text that cannot convert fails inside Fill and the
    ''' exception reaches the caller.
    ''' </summary>
    Public Function GetOpcionesPregunta(ByVal IdPregunta As String) As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_OPCION_ETIQUETA_PREGUNTA, cn)
        Dim Tabla As New DataTable
        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure

        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' Reads the controls for one (IdEtiqueta, IdValor) pair, the same key EliminarControles
    ''' deletes by and InsertarControles writes under. Both strings go as NVarChar without the fixed
    ''' VarChar(50) and VarChar(10) sizes the write methods declare.
    ''' </summary>
    Public Function getControles(ByVal IdEtiqueta As String, ByVal IdValor As String) As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_CONTROLES, cn)
        Dim Tabla As New DataTable
        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure

        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdEtiqueta", IdEtiqueta)
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdValor", IdValor)
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' Returns the rows the procedure selects for one IdEtiqueta; when it selects none the result
    ''' is an empty DataTable, not an exception.
    ''' </summary>
    Public Function GetEtiquetaUnica(ByVal IdEtiqueta As String) As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_ETIQUETA_UNICA, cn)
        Dim Tabla As New DataTable
        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure

        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdEtiqueta", IdEtiqueta)
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' Updates the description of one etiqueta in its own transaction and returns rows affected or
    ''' -1; Descripcion is sent as VarChar(1000), so longer text is truncated.
    ''' </summary>
    Public Function EditarEtiqueta(ByVal IdEtiqueta As String, ByVal Descripcion As String) As Integer
        Dim cmd As New SqlCommand(spSPU_ETIQUETA, cn)
        Dim iResultado As Integer
        Dim sMensaje As String
        Try
            cn.Open()
            Dim tran As SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdEtiqueta", SqlDbType.VarChar, 50)).Value = IdEtiqueta
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.VarChar, 1000)).Value = Descripcion
            cmd.Transaction = tran

            iResultado = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return iResultado
        Catch ex As SqlException
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes one option by the same (IdEtiqueta, IdValor) pair that InsertarOpcion and
    ''' EditarOpcion use; a 0 result means the procedure reported no row removed.
    ''' </summary>
    Public Function EliminarOpcion(ByVal IdEtiqueta As String, ByVal IdValor As String) As Integer
        Dim cmd As New SqlCommand(spSPD_ETIQUETA_OPCIONES, cn)
        Dim iResultado As Integer
        Dim sMensaje As String
        Try
            cn.Open()
            Dim tran As SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdEtiqueta", SqlDbType.VarChar, 50)).Value = IdEtiqueta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = IdValor
            cmd.Transaction = tran

            iResultado = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return iResultado
        Catch ex As SqlException
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs an insert procedure through a data adapter instead of ExecuteNonQuery, so whatever
    ''' result set the procedure selects comes back as a DataTable, empty if it selects nothing.
    ''' There is no explicit transaction or Try block: the procedure runs under autocommit and
    ''' errors reach the caller.
    ''' </summary>
    Public Function InsertarEtiqueta(ByVal IdPregunta As String, ByVal IdNemotecnico As String, ByVal cDescripcion As String, ByVal IdUsuario As String) As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPI_ETIQUETA, cn)
        Dim Tabla As New DataTable

        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdNemotecnico", IdNemotecnico)
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@Descripcion", cDescripcion)
        ' The procedure parameter is named @cUsuario although the argument is IdUsuario; this name
        ' must match the procedure's.
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@cUsuario", IdUsuario)
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' Adds one option value with its display text (Glosa, VarChar(2000)) and position (Orden),
    ''' keyed by IdEtiqueta and IdValor.
    ''' </summary>
    Public Function InsertarOpcion(ByVal IdEtiqueta As String, ByVal IdValor As String, ByVal Glosa As String, ByVal Orden As Integer) As Integer
        Dim cmd As New SqlCommand(spSPI_ETIQUETA_OPCION, cn)
        Dim iResultado As Integer
        Dim sMensaje As String
        Try
            cn.Open()
            Dim tran As SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdEtiqueta", SqlDbType.VarChar, 50)).Value = IdEtiqueta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = IdValor
            cmd.Parameters.Add(New SqlParameter("@Glosa", SqlDbType.VarChar, 2000)).Value = Glosa
            ' The size 4 given for Int parameters has no effect, since Int is a fixed-length type.
            cmd.Parameters.Add(New SqlParameter("@Orden", SqlDbType.Int, 4)).Value = Orden
            cmd.Transaction = tran

            iResultado = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return iResultado
        Catch ex As SqlException
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one control row under an (IdEtiqueta, IdValor) option. IdCombo, Script and Label are
    ''' turned into SQL NULL when they hold their empty value; every other argument is sent as
    ''' given.
    ''' </summary>
    Public Function InsertarControles(ByVal IdEtiqueta As String, ByVal IdValor As String, ByVal IdControl As Int32, ByVal Orden As Integer, ByVal IdAccion As String, ByVal Longitud As Integer, ByVal Decimales As Integer, ByVal IdCombo As Integer, ByVal Script As String, ByVal Label As String, ByVal Obligatorio As Integer) As Integer
        Dim cmd As New SqlCommand(spSPI_ETIQUETAOPCIONES_CONTROL, cn)
        Dim iResultado As Integer
        Dim sMensaje As String
        Try
            cn.Open()
            Dim tran As SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdEtiqueta", SqlDbType.VarChar, 50)).Value = IdEtiqueta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = IdValor
            cmd.Parameters.Add(New SqlParameter("@IdControl", SqlDbType.Int, 10)).Value = IdControl
            cmd.Parameters.Add(New SqlParameter("@Orden", SqlDbType.Int, 4)).Value = Orden
            cmd.Parameters.Add(New SqlParameter("@IdAccion", SqlDbType.VarChar, 10)).Value = IdAccion
            cmd.Parameters.Add(New SqlParameter("@Longitud", SqlDbType.Int, 4)).Value = Longitud
            cmd.Parameters.Add(New SqlParameter("@Decimales", SqlDbType.Int, 4)).Value = Decimales
            ' IIf returns Object and evaluates both branches, which is harmless here because
            ' neither has side effects. Example: IdCombo = 0 sends NULL and IdCombo = 7 sends 7,
            ' so 0 can never be stored as a combo id.
            cmd.Parameters.Add(New SqlParameter("@IdCombo", SqlDbType.Int, 4)).Value = IIf(IdCombo = 0, DBNull.Value, IdCombo)
            ' VB string comparison treats Nothing as equal to "", so both Nothing and an empty
            ' Script become NULL, and Label on the next line follows the same rule; a script over
            ' 100 characters is truncated to 100.
            cmd.Parameters.Add(New SqlParameter("@Script", SqlDbType.VarChar, 100)).Value = IIf(Script = "", DBNull.Value, Script)
            cmd.Parameters.Add(New SqlParameter("@Label", SqlDbType.VarChar, 100)).Value = IIf(Label = "", DBNull.Value, Label)
            cmd.Parameters.Add(New SqlParameter("@Obligatorio", SqlDbType.Int, 4)).Value = Obligatorio
            cmd.Transaction = tran

            iResultado = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return iResultado
        Catch ex As SqlException
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes the controls stored under one (IdEtiqueta, IdValor) pair; the count is what the
    ''' procedure reports removed, so 0 is a normal result when none existed.
    ''' </summary>
    Public Function EliminarControles(ByVal IdEtiqueta As String, ByVal IdValor As String) As Integer
        Dim cmd As New SqlCommand(spSPD_ETIQUETAOPCIONES_CONTROL, cn)
        Dim iResultado As Integer
        Dim sMensaje As String
        Try
            cn.Open()
            Dim tran As SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdEtiqueta", SqlDbType.VarChar, 50)).Value = IdEtiqueta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = IdValor
            cmd.Transaction = tran

            iResultado = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return iResultado
        Catch ex As SqlException
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same parameters and sizes as InsertarOpcion, sent to the update procedure; a reported count
    ''' of 0 comes back as 0, distinct from the -1 returned after an exception.
    ''' </summary>
    Public Function EditarOpcion(ByVal IdEtiqueta As String, ByVal IdValor As String, ByVal Glosa As String, ByVal Orden As Integer) As Integer
        Dim cmd As New SqlCommand(spSPU_ETIQUETA_OPCION, cn)
        Dim iResultado As Integer
        Dim sMensaje As String
        Try
            cn.Open()
            Dim tran As SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@IdEtiqueta", SqlDbType.VarChar, 50)).Value = IdEtiqueta
            cmd.Parameters.Add(New SqlParameter("@IdValor", SqlDbType.VarChar, 10)).Value = IdValor
            cmd.Parameters.Add(New SqlParameter("@Glosa", SqlDbType.VarChar, 2000)).Value = Glosa
            cmd.Parameters.Add(New SqlParameter("@Orden", SqlDbType.Int, 4)).Value = Orden
            cmd.Transaction = tran

            iResultado = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()
            Return iResultado
        Catch ex As SqlException
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            sMensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    Public Function GetEtiquetas(ByVal nombre As String, ByVal CodigoProyecto As Integer) As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_ETIQUETA, cn)
        Dim Tabla As New DataTable

        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@TextoBuscar", nombre)
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' Takes IdEtiqueta as a Guid sent as UniqueIdentifier, whereas the write methods take it as a
    ''' String sent as VarChar(50).
    ''' </summary>
    Public Function GetOpciones(ByVal IdEtiqueta As Guid) As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_ETIQUETA_OPCIONES, cn)
        Dim Tabla As New DataTable

        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdEtiqueta", IdEtiqueta)
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function

    ''' <summary>
    ''' Looks up by a question id sent as UniqueIdentifier; GetOpcionesPregunta takes its question
    ''' id as a String instead.
    ''' </summary>
    Public Function GetEtiquetaPregunta(ByVal IdPregunta As Guid) As System.Data.DataTable
        Dim DAEtiquetas As New SqlClient.SqlDataAdapter(spSPS_ETIQUETA_PREGUNTA, cn)
        Dim Tabla As New DataTable

        DAEtiquetas.SelectCommand.CommandType = CommandType.StoredProcedure
        DAEtiquetas.SelectCommand.Parameters.AddWithValue("@IdPregunta", IdPregunta)
        DAEtiquetas.Fill(Tabla)
        Return Tabla
    End Function
End Class
