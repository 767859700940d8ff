' Runs SQL Server stored procedures for an organization's locals, its project assignments, combos
' and each combo's per-language parameters. Each write method opens the shared connection, starts
' a transaction, binds typed parameters, executes, commits and closes, then returns the
' affected-row count or -1 if anything throws. Each read method fills a new DataTable through a
' SqlDataAdapter and lets exceptions reach the caller. All methods of an instance share one
' SqlConnection, so calls on the same instance must not overlap: Open on a connection that is
' already open throws, and a write turns that into -1.
Imports System.Data.SqlClient
Imports System.Configuration

Public Class CDLocal
    ''' <summary>
    ''' Read once per instance from appSettings; if the key is absent, nothing fails here and the
    ''' error appears at the first Open or Fill.
    ''' </summary>
    Private Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    ''' <summary>
    ''' Field initializers run in declaration order, so Conn is set before this connection is built;
    ''' every method below reuses this one object.
    ''' </summary>
    Private cn As New SqlConnection(Conn)

    ''' <summary>
    ''' Each constant must equal the procedure's name in the database character for character,
    ''' including SPS_PARAMATRO_LISTA as spelled.
    ''' </summary>
    Const spSPS_LOCAL_ORGANIZACION As String = "SPS_LOCAL_ORGANIZACION"
    Const spSPS_LOCAL As String = "SPS_LOCAL"
    Const spSPI_LOCAL As String = "SPI_LOCAL"
    Const spSPU_LOCAL As String = "SPU_LOCAL"

    Const spSPS_ASIGNAR_PROYECTOS_LOCAL As String = "SPS_ASIGNAR_PROYECTOS_LOCAL"
    Const spSPI_PROYECTOS_ORGANIZACION As String = "SPI_PROYECTOS_ORGANIZACION"
    Const spSPD_PROYECTOS_ORGANIZACION As String = "SPD_PROYECTOS_ORGANIZACION"

    Const spSPI_COMBO As String = "SPI_COMBO"
    Const spSPU_COMBO As String = "SPU_COMBO"
    Const spSPS_COMBO_LISTA As String = "SPS_COMBO_LISTA"
    Const spSPS_COMBO_ID As String = "SPS_COMBO_ID"

    Const spSPS_PARAMETRO_ID As String = "SPS_PARAMETRO_ID"
    Const spSPS_PARAMATRO_LISTA As String = "SPS_PARAMATRO_LISTA"
    Const spSPI_PARAMETRO As String = "SPI_PARAMETRO"
    Const spSPU_PARAMETRO As String = "SPU_PARAMETRO"
    Const spSPD_PARAMETRO As String = "SPD_PARAMETRO"


    ''' <summary>
    ''' A parameter row is keyed by combo id, a two-character language code and a code of up to ten
    ''' characters; the same three values key EditParametro and ListaItemsxId.
    ''' </summary>
    Function DeleteParametro(IdCombo As Integer, IdIdioma As String, IdParam As String) As Integer

        Dim cmd As New SqlClient.SqlCommand(spSPD_PARAMETRO, cn)
        Dim rowsAffected As Integer
        Dim strError As String

        Try
            cn.Open()
            ' Once a transaction is open on the connection, SqlClient requires every command run
            ' on it to carry that transaction, or ExecuteNonQuery throws.
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            ' With an explicit size, SqlClient truncates longer input strings before sending them,
            ' so a language value "ESP" reaches the procedure as "ES" and no error is raised.
            cmd.Parameters.Add(New SqlParameter("@IdCombo", SqlDbType.Int, 4)).Value = IdCombo
            cmd.Parameters.Add(New SqlParameter("@IdIdioma", SqlDbType.VarChar, 2)).Value = IdIdioma
            cmd.Parameters.Add(New SqlParameter("@CodigoParametro", SqlDbType.VarChar, 10)).Value = IdParam
            cmd.Transaction = tran

            ' The count comes from the procedure's DONE messages; a procedure that suppresses row
            ' counts yields -1 here, which callers cannot tell apart from the failure value.
            rowsAffected = cmd.ExecuteNonQuery()
            ' If ExecuteNonQuery throws, Commit is skipped and the Close in the handler discards
            ' the still-pending transaction, so a failed call leaves no partial change.
            tran.Commit()
            cn.Close()

            DeleteParametro = rowsAffected

        Catch ex As SqlException
            ' The message stays in a local variable; the caller only ever sees -1, whether the
            ' failure came from the server, from Open or from parameter binding.
            strError = ex.Message.ToString
            cn.Close()
            DeleteParametro = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            DeleteParametro = -1
        End Try
    End Function

    ''' <summary>
    ''' Takes the same key as DeleteParametro plus a description truncated at 150 characters and an
    ''' integer state; only the procedure name separates it from NewParametro.
    ''' </summary>
    Function EditParametro(IdCombo As Integer, IdIdioma As String, IdParam As String, Descripcion As String, Estado As Integer) As Integer
        Dim cmd As New SqlClient.SqlCommand(spSPU_PARAMETRO, cn)
        Dim rowsAffected As Integer
        Dim strError As String

        Try
            cn.Open()
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCombo", SqlDbType.Int, 4)).Value = IdCombo
            cmd.Parameters.Add(New SqlParameter("@IdIdioma", SqlDbType.VarChar, 2)).Value = IdIdioma
            cmd.Parameters.Add(New SqlParameter("@CodigoParametro", SqlDbType.VarChar, 10)).Value = IdParam
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.VarChar, 150)).Value = Descripcion
            cmd.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4)).Value = Estado
            cmd.Transaction = tran

            rowsAffected = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()

            EditParametro = rowsAffected

        Catch ex As SqlException
            strError = ex.Message.ToString
            cn.Close()
            EditParametro = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            EditParametro = -1
        End Try
    End Function

    ''' <summary>
    ''' Binds exactly the parameter set EditParametro binds, so whether a duplicate key is rejected
    ''' or overwrites depends on SPI_PARAMETRO, surfacing here as -1 or a row count.
    ''' </summary>
    Function NewParametro(IdCombo As Integer, IdIdioma As String, IdParam As String, Descripcion As String, Estado As Integer) As Integer

        Dim cmd As New SqlClient.SqlCommand(spSPI_PARAMETRO, cn)
        Dim rowsAffected As Integer
        Dim strError As String

        Try
            cn.Open()
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCombo", SqlDbType.Int, 4)).Value = IdCombo
            cmd.Parameters.Add(New SqlParameter("@IdIdioma", SqlDbType.VarChar, 2)).Value = IdIdioma
            cmd.Parameters.Add(New SqlParameter("@CodigoParametro", SqlDbType.VarChar, 10)).Value = IdParam
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.VarChar, 150)).Value = Descripcion
            cmd.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4)).Value = Estado
            cmd.Transaction = tran

            rowsAffected = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()

            NewParametro = rowsAffected

        Catch ex As SqlException
            strError = ex.Message.ToString
            cn.Close()
            NewParametro = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            NewParametro = -1
        End Try

    End Function

    ''' <summary>
    ''' AddWithValue infers types from the arguments: Integer becomes Int and String becomes
    ''' NVarChar sized to the value, so no truncation happens here unlike the write methods. Fill
    ''' opens the closed connection and closes it again; no matching row gives an empty table, and
    ''' errors propagate.
    ''' </summary>
    Function ListaItemsxId(IdCombo As Integer, IdIdioma As String, IdParam As String) As DataTable
        Dim da As New SqlClient.SqlDataAdapter(spSPS_PARAMETRO_ID, cn)
        Dim dt As New DataTable

        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdCombo", IdCombo)
        da.SelectCommand.Parameters.AddWithValue("@IdIdioma", IdIdioma)
        da.SelectCommand.Parameters.AddWithValue("@CodigoParametro", IdParam)

        da.Fill(dt)

        Return dt

    End Function

    ''' <summary>
    ''' Returns every parameter row the list procedure yields for one combo, across languages unless
    ''' the procedure filters them.
    ''' </summary>
    Function ListaItemsxIdCombo(IdCombo As Integer) As DataTable
        Dim da As New SqlClient.SqlDataAdapter(spSPS_PARAMATRO_LISTA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdCombo", IdCombo)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Descripcion is cut to 80 characters before sending, the same limit NewCombo uses.
    ''' </summary>
    Function EditCombo(IdCombo As Integer, Descripcion As String, Estado As Integer) As Integer
        Dim cmd As New SqlClient.SqlCommand(spSPU_COMBO, cn)
        Dim rowsAffected As Integer
        Dim strError As String

        Try
            cn.Open()
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@IdCombo", SqlDbType.Int, 4)).Value = IdCombo
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.VarChar, 80)).Value = Descripcion
            cmd.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4)).Value = Estado
            cmd.Transaction = tran

            rowsAffected = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()

            EditCombo = rowsAffected

        Catch ex As SqlException
            strError = ex.Message.ToString
            cn.Close()
            EditCombo = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            EditCombo = -1
        End Try
    End Function

    ''' <summary>
    ''' Only the description is sent; the result is the affected-row count, not the identifier of
    ''' the new combo, so a caller needing the id has to read it back through ListaCombos.
    ''' </summary>
    Function NewCombo(Descripcion As String) As Integer

        Dim cmd As New SqlClient.SqlCommand(spSPI_COMBO, cn)
        Dim rowsAffected As Integer
        Dim strError As String

        Try

            cn.Open()
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@Descripcion", SqlDbType.VarChar, 80)).Value = Descripcion
            cmd.Transaction = tran

            rowsAffected = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()

            NewCombo = rowsAffected

        Catch ex As SqlException
            strError = ex.Message.ToString
            cn.Close()
            NewCombo = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            NewCombo = -1
        End Try

    End Function

    ''' <summary>
    ''' Takes no arguments and adds no parameters, so the procedure must declare none without
    ''' defaults.
    ''' </summary>
    Function ListaCombos() As DataTable
        Dim da As New SqlClient.SqlDataAdapter(spSPS_COMBO_LISTA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Same shape as ListaCombos but filtered by id; an unknown id gives an empty table rather than
    ''' an error.
    ''' </summary>
    Function ListaCombosxID(IdCombo As Integer) As DataTable
        Dim da As New SqlClient.SqlDataAdapter(spSPS_COMBO_ID, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdCombo", IdCombo)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Links one project to one organization per call, each in its own committed transaction. A
    ''' caller that clears with QuitarProyectos and then assigns several projects gets no atomicity
    ''' across those calls: a failure on the third assignment leaves the clear and the first two
    ''' assignments committed.
    ''' </summary>
    Public Function AsignarProyecto(CodOrganizacion As Integer, CodigoProyecto As Integer) As Integer

        Dim cmd As New SqlClient.SqlCommand(spSPI_PROYECTOS_ORGANIZACION, cn)
        Dim rowsAffected As Integer
        Dim strError As String
        Try

            cn.Open()
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@CodOrganizacion", SqlDbType.Int, 4)).Value = CodOrganizacion
            cmd.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4)).Value = CodigoProyecto
            cmd.Transaction = tran

            rowsAffected = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()

            AsignarProyecto = rowsAffected

        Catch ex As SqlException
            strError = ex.Message.ToString
            cn.Close()
            AsignarProyecto = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            AsignarProyecto = -1
        End Try
    End Function

    ''' <summary>
    ''' Takes only the organization code, so what it removes is decided entirely by
    ''' SPD_PROYECTOS_ORGANIZACION for that organization.
    ''' </summary>
    Function QuitarProyectos(CodOrganizacion As Integer) As Integer

        Dim cmd As New SqlClient.SqlCommand(spSPD_PROYECTOS_ORGANIZACION, cn)
        Dim rowsAffected As Integer
        Dim strError As String

        Try

            cn.Open()
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@CodOrganizacion", SqlDbType.Int, 4)).Value = CodOrganizacion
            cmd.Transaction = tran

            rowsAffected = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()

            QuitarProyectos = rowsAffected

        Catch ex As SqlException
            strError = ex.Message.ToString
            cn.Close()
            QuitarProyectos = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            QuitarProyectos = -1
        End Try

    End Function

    Function ListarProyectosAsignados(ByVal CodigoOrganizacion As Integer) As DataTable
        Dim da As New SqlClient.SqlDataAdapter(spSPS_ASIGNAR_PROYECTOS_LOCAL, cn)
        Dim dt As New DataTable

        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodOrganizacion", CodigoOrganizacion)

        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' The method receives the long description before the short one, while the parameters are
    ''' added short first; binding is by name, so the order of Add calls does not matter, but
    ''' positional callers must keep the argument order. Short and long descriptions are cut to 200
    ''' and 500 characters.
    ''' </summary>
    Public Function EditarLocal(CodigoLocal As Integer, CodigoOrganizacion As Integer, DescripcioLocal As String, DescripcionCorta As String, Estado As Integer) As Integer

        Dim cmd As New SqlClient.SqlCommand(spSPU_LOCAL, cn)
        Dim rowsAffected As Integer
        Dim strError As String

        Try
            cn.Open()
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4)).Value = CodigoLocal
            cmd.Parameters.Add(New SqlParameter("@CodigoOrganizacion", SqlDbType.Int, 4)).Value = CodigoOrganizacion
            cmd.Parameters.Add(New SqlParameter("@DescripcionCorta", SqlDbType.VarChar, 200)).Value = DescripcionCorta
            cmd.Parameters.Add(New SqlParameter("@DescripcionLocal", SqlDbType.VarChar, 500)).Value = DescripcioLocal
            cmd.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4)).Value = Estado
            cmd.Transaction = tran

            rowsAffected = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()

            EditarLocal = rowsAffected

        Catch ex As SqlException
            strError = ex.Message.ToString
            cn.Close()
            EditarLocal = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            EditarLocal = -1
        End Try
    End Function

    ''' <summary>
    ''' Unlike EditarLocal no state or local code is sent, so both come from the procedure or the
    ''' table's defaults.
    ''' </summary>
    Function InsertarLocal(CodigoOrganizacion As Integer, DescripcioLocal As String, DescripcionCorta As String) As Integer

        Dim cmd As New SqlClient.SqlCommand(spSPI_LOCAL, cn)
        Dim rowsAffected As Integer
        Dim strError As String

        Try

            cn.Open()
            Dim tran As SqlClient.SqlTransaction = cn.BeginTransaction()
            cmd.Transaction = tran
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@CodigoOrganizacion", SqlDbType.Int, 4)).Value = CodigoOrganizacion
            cmd.Parameters.Add(New SqlParameter("@DescripcionCorta", SqlDbType.VarChar, 200)).Value = DescripcionCorta
            cmd.Parameters.Add(New SqlParameter("@DescripcionLocal", SqlDbType.VarChar, 500)).Value = DescripcioLocal
            cmd.Transaction = tran

            rowsAffected = cmd.ExecuteNonQuery()
            tran.Commit()
            cn.Close()

            InsertarLocal = rowsAffected

        Catch ex As SqlException
            strError = ex.Message.ToString
            cn.Close()
            InsertarLocal = -1
        Catch e As Exception
            strError = e.Message.ToString
            cn.Close()
            InsertarLocal = -1
        End Try
    End Function


    ''' <summary>
    ''' Reads through SPS_LOCAL with the same single argument as ListarLocalOrganizacion; the two
    ''' differ only in which procedure shapes the rows.
    ''' </summary>
    Function ListarSede(ByVal CodigoOrganizacion As Integer) As DataTable
        Dim da As New SqlClient.SqlDataAdapter(spSPS_LOCAL, cn)
        Dim dt As New DataTable

        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoOrganizacion", CodigoOrganizacion)

        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Shares the connection like the other reads; if called while a write on the same instance
    ''' holds it open, Fill uses the open connection and leaves it open.
    ''' </summary>
    Function ListarLocalOrganizacion(ByVal CodigoOrganizacion As Integer) As DataTable
        Dim da As New SqlClient.SqlDataAdapter(spSPS_LOCAL_ORGANIZACION, cn)
        Dim dt As New DataTable

        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoOrganizacion", CodigoOrganizacion)

        da.Fill(dt)
        Return dt
    End Function


End Class
