' Runs SQL Server stored procedures to read and write projects, visit groups, visits, PTIDs,
' organizations, service types and map data, with each procedure named by a constant. Reads use a
' SqlDataAdapter that fills and returns a new DataTable. Fill opens and closes the connection
' itself, and any exception it raises reaches the caller. Writes build a SqlCommand with typed
' parameters, open the connection, run the procedure inside their own transaction and commit. They
' return ExecuteNonQuery's count, or -1 after any exception. Every method uses the single
' SqlConnection field of the instance, so calls on one instance must run one at a time.
Imports System.Data.SqlClient
Imports System.Configuration
''' <summary>
''' Each instance owns its own connection object, and every method leaves it closed on the way out,
''' so one instance can serve any number of sequential calls.
''' </summary>
Public Class CDProyecto
    ''' <summary>
    ''' Read from appSettings when the instance is constructed. If the key is absent, the connection
    ''' below gets no usable connection string, and the first Open or Fill throws.
    ''' </summary>
    Dim Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    ''' <summary>
    ''' Shared by every method. The write methods open and close it explicitly. The read methods
    ''' leave that to SqlDataAdapter.Fill, which opens a closed connection and closes it again when
    ''' done.
    ''' </summary>
    Dim cn As New SqlConnection(Conn)

#Region "Consultas Configurar Proyecto"

#Region "STORED PROCEDURES"
    '---------------- Proyecto --------------------
    Const spSPS_PROYECTO_ORGANIZACION As String = "SPS_PROYECTO_ORGANIZACION"
    ''' <summary>
    ''' Each name is passed as command text with CommandType.StoredProcedure. In the methods below,
    ''' SPS names feed adapters that return tables, SPI names back the insert methods, SPU names the
    ''' edit methods and SPD names the delete methods.
    ''' </summary>
    Const spSPI_PROYECTO As String = "SPI_PROYECTO"
    Const spSPS_PROYECTO_UNICO As String = "SPS_PROYECTO_UNICO"
    Const spSPU_PROYECTO As String = "SPU_PROYECTO"

    '----------------- Grupo Visita ----------------
    Const spSPS_GRUPO_VISITA_PROYECTO As String = "SPS_GRUPO_VISITA_PROYECTO"
    Const spSPI_GRUPO_VISITA As String = "SPI_GRUPO_VISITA"
    Const spSPU_GRUPO_VISITA As String = "SPU_GRUPO_VISITA"
    Const spSPD_GRUPO_VISITA As String = "SPD_GRUPO_VISITA"

    '----------------- Visita ----------------------
    Const spSPS_VISITAS As String = "SPS_VISITAS"
    Const spSPI_VISITAS As String = "SPI_VISITAS"
    Const spSPU_VISITAS As String = "SPU_VISITAS"
    Const spSPD_VISITAS As String = "SPD_VISITAS"
    '------------------ Organizacion  ------------
    Const spSPS_ORGANIZACION As String = "SPS_ORGANIZACION"
    '------------------ TipoServicio  ------------
    Const spSPS_TIPOSERVICIO As String = "SPS_TIPOSERVICIO"

    ''' <summary>
    ''' From here to the end of the region, each constant is used by exactly one method:
    ''' ListarVisitasCantidad, GetListarPacientesPTID, ListarProyectosActivos, ListarPTIDs,
    ''' ListarCabecera, InsertarPTID, LimpiarPTIDs and EliminarPTID, in that order.
    ''' </summary>
    Const spSPS_VISITA_CANTIDAD_FORMATO As String = "SPS_VISITA_CANTIDAD_FORMATO"

    Const spSPS_PACIENTE_PTID As String = "SPS_PACIENTE_PTID"

    Const spSPS_LISTAR_PROYECTOS_ACTIVOS As String = "SPS_LISTAR_PROYECTOS_ACTIVOS"

    Const spSPS_LISTAR_CODIGOS_LOCALPROYECTO As String = "SPS_LISTAR_CODIGOS_LOCALPROYECTO"

    Const spSPS_LISTAR_CABECERA_PTID As String = "SPS_LISTAR_CABECERA_PTID"

    Const spSPI_CODIGO_IDEN As String = "SPI_CODIGO_IDEN"

    Const spSPD_LIMPIAR_CODIGOS As String = "SPD_LIMPIAR_CODIGOS"
    Const spSPD_ELIMINAR_PTID As String = "SPD_ELIMINAR_PTID"

#End Region


    Public Function EliminarPTID(ByVal PTID As String, _
                        ByVal CodigoLocal As Integer, _
                        ByVal CodigoProyecto As Integer) As Integer
        ' Created outside the Try, which is safe because the constructor only stores the text and
        ' the connection reference.
        Dim acceso As New SqlCommand(spSPD_ELIMINAR_PTID, cn)
        Try
            ' Throws InvalidOperationException, handled by the second catch, if this instance's
            ' connection is already open.
            cn.Open()
            Dim tx As SqlTransaction
            ' BeginTransaction requires an open connection, so it must come after Open.
            tx = cn.BeginTransaction
            ' While a local transaction is pending, any command on that connection must carry it,
            ' or ExecuteNonQuery throws InvalidOperationException.
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            ' Int parameters declare size 4, the byte width of SQL int. Strings are sent as
            ' VarChar with the width the procedure expects.
            acceso.Parameters.Add(New SqlParameter("@Numero", SqlDbType.VarChar, 40))
            acceso.Parameters("@Numero").Value = PTID

            acceso.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoLocal").Value = CodigoLocal

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Transaction = tx
            ' Returns the number of rows affected, including rows changed by triggers. If the
            ' procedure sets NOCOUNT on, the result is -1, the same value the catch blocks return.
            Dim result As Integer = acceso.ExecuteNonQuery
            ' Commit runs only after a successful execute. If execution throws, control jumps to a
            ' catch, and closing the connection there rolls back the uncommitted transaction.
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            ' Closing returns the connection to its closed state so the next call on this instance
            ' can open it again.
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same flow and the same three parameters as EliminarPTID, but it runs the clearing procedure.
    ''' Which rows are removed is decided inside the procedure, not by this code.
    ''' </summary>
    Public Function LimpiarPTIDs(ByVal PTID As String, _
                        ByVal CodigoLocal As Integer, _
                        ByVal CodigoProyecto As Integer) As Integer
        Dim acceso As New SqlCommand(spSPD_LIMPIAR_CODIGOS, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            ' SqlClient binds stored procedure parameters by name, so these names must match the
            ' procedure's own, while the order of the Add calls does not matter.
            acceso.Parameters.Add(New SqlParameter("@Numero", SqlDbType.VarChar, 40))
            acceso.Parameters("@Numero").Value = PTID

            acceso.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoLocal").Value = CodigoLocal

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The argument order here is local, project, number, unlike EliminarPTID and LimpiarPTIDs,
    ''' which take the number first. Callers passing arguments by position must follow this order.
    ''' </summary>
    Public Function InsertarPTID(ByVal CodigoLocal As Integer, _
                        ByVal CodigoProyecto As Integer, _
                        ByVal Numero As String) As Integer
        Dim acceso As New SqlCommand(spSPI_CODIGO_IDEN, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoLocal").Value = CodigoLocal

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@Numero", SqlDbType.VarChar, 40))
            acceso.Parameters("@Numero").Value = Numero

            acceso.Transaction = tx
            ' If the procedure or the table rejects the row, for example on a constraint
            ' violation, the resulting SqlException makes this method return -1.
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the header rows for one PTID in a local and project, or an empty table when nothing
    ''' matches. Unlike the write methods, exceptions from Fill are not caught and propagate to the
    ''' caller.
    ''' </summary>
    Public Function ListarCabecera(ByVal Numero As String, ByVal CodigoLocal As Integer, ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTAR_CABECERA_PTID, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        ' AddWithValue infers the SQL type from the .NET type, so Integer becomes int and String
        ' becomes nvarchar. The write methods instead declare varchar explicitly.
        da.SelectCommand.Parameters.AddWithValue("@Numero", Numero)
        da.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        ' Fill opens the closed shared connection, loads the first result set into dt, and closes
        ' the connection again.
        da.Fill(dt)
        Return dt
    End Function

    Public Function ListarPTIDs(ByVal CodigoLocal As Integer, ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTAR_CODIGOS_LOCALPROYECTO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@IdLocal", CodigoLocal)
        da.SelectCommand.Parameters.AddWithValue("@IdProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Sends no parameters, so no filtering happens on this side; the result is whatever the
    ''' procedure selects.
    ''' </summary>
    Public Function ListarProyectosActivos() As DataTable
        Dim da As New SqlDataAdapter(spSPS_LISTAR_PROYECTOS_ACTIVOS, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function

    Public Function GetListarPacientesPTID(ByVal CodigoProyecto As Integer, _
                                           ByVal CodigoLocal As Integer, _
                                           ByVal IdIdioma As String, _
                                           ByVal strPID As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PACIENTE_PTID, cn)

        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)

        da.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        da.SelectCommand.Parameters.AddWithValue("@IdIdioma", IdIdioma)
        da.SelectCommand.Parameters.AddWithValue("@Codigo", strPID)
        da.Fill(dt)
        Return dt
    End Function

    Public Function ListarVisitasCantidad(ByVal CodigoProyecto As Integer, ByVal CodigoGrupoVisita As Integer, ByVal Sexo As Integer _
                                               , ByVal PTID As String, ByVal CodigoUsuario As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VISITA_CANTIDAD_FORMATO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@CodigoGrupoVisita", CodigoGrupoVisita)
        da.SelectCommand.Parameters.AddWithValue("@Sexo", Sexo)
        da.SelectCommand.Parameters.AddWithValue("@HC", PTID)
        da.SelectCommand.Parameters.AddWithValue("@Usuario", CodigoUsuario)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the service type rows for one organization code, or an empty table if there are
    ''' none.
    ''' </summary>
    Public Function ListarTipoServicio(ByVal CodigoOrganizacion As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_TIPOSERVICIO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoOrganizacion", CodigoOrganizacion)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Sends no parameters and returns the full result of the organization procedure.
    ''' </summary>
    Public Function ListarOrganizacion() As DataTable
        Dim da As New SqlDataAdapter(spSPS_ORGANIZACION, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' A visit is addressed by project, group and visit code together, and all three are passed to
    ''' the delete procedure.
    ''' </summary>
    Public Function EliminarVisita(ByVal CodigoProyecto As Integer, _
                            ByVal CodigoGrupoVisita As Integer, _
                            ByVal CodigoVisita As Integer) As Integer
        Dim acceso As New SqlCommand(spSPD_VISITAS, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoGrupoVisita").Value = CodigoGrupoVisita

            acceso.Parameters.Add(New SqlParameter("@CodigoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoVisita").Value = CodigoVisita

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function
    Public Function EditarVisita(ByVal CodigoProyecto As Integer, _
                            ByVal CodigoGrupoVisita As Integer, _
                            ByVal CodigoVisita As Integer, _
                            ByVal Descripcion As String, _
                            ByVal DescripcionCorta As String, _
                            ByVal Orden As Integer, _
                            ByVal Usuario As String, _
                            ByVal Estado As Integer) As Integer
        Dim acceso As New SqlCommand(spSPU_VISITAS, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoGrupoVisita").Value = CodigoGrupoVisita

            acceso.Parameters.Add(New SqlParameter("@CodigoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoVisita").Value = CodigoVisita

            ' The widths are fixed here: description VarChar(100), short description VarChar(50),
            ' and user VarChar(10).
            acceso.Parameters.Add(New SqlParameter("@DescripcionVisita", SqlDbType.VarChar, 100))
            acceso.Parameters("@DescripcionVisita").Value = Descripcion

            acceso.Parameters.Add(New SqlParameter("@DescripcionCorta", SqlDbType.VarChar, 50))
            acceso.Parameters("@DescripcionCorta").Value = DescripcionCorta

            acceso.Parameters.Add(New SqlParameter("@OrdenVisita", SqlDbType.Int, 4))
            acceso.Parameters("@OrdenVisita").Value = Orden

            acceso.Parameters.Add(New SqlParameter("@UsuarioModificacion", SqlDbType.VarChar, 10))
            acceso.Parameters("@UsuarioModificacion").Value = Usuario

            acceso.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4))
            acceso.Parameters("@Estado").Value = Estado

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Takes the same arguments as EditarVisita, including the visit code, so the caller passes the
    ''' new visit's code along with its group and project.
    ''' </summary>
    Public Function InsertarVisita(ByVal CodigoProyecto As Integer, _
                                   ByVal CodigoGrupoVisita As Integer, _
                                   ByVal CodigoVisita As Integer, _
                                   ByVal Descripcion As String, _
                                   ByVal DescripcionCorta As String, _
                                   ByVal Orden As Integer, _
                                   ByVal Usuario As String, _
                                   ByVal Estado As Integer) As Integer
        Dim acceso As New SqlCommand(spSPI_VISITAS, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoGrupoVisita").Value = CodigoGrupoVisita

            acceso.Parameters.Add(New SqlParameter("@CodigoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoVisita").Value = CodigoVisita

            acceso.Parameters.Add(New SqlParameter("@DescripcionVisita", SqlDbType.VarChar, 100))
            acceso.Parameters("@DescripcionVisita").Value = Descripcion

            acceso.Parameters.Add(New SqlParameter("@DescripcionCorta", SqlDbType.VarChar, 50))
            acceso.Parameters("@DescripcionCorta").Value = DescripcionCorta

            acceso.Parameters.Add(New SqlParameter("@OrdenVisita", SqlDbType.Int, 4))
            acceso.Parameters("@OrdenVisita").Value = Orden

            acceso.Parameters.Add(New SqlParameter("@UsuarioCreacion", SqlDbType.VarChar, 10))
            acceso.Parameters("@UsuarioCreacion").Value = Usuario

            acceso.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4))
            acceso.Parameters("@Estado").Value = Estado

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reads visits through SPS_VISITAS, filtered by project and group, so its rows correspond to
    ''' what InsertarVisita, EditarVisita and EliminarVisita write.
    ''' </summary>
    Public Function ListarEtapasPorGrupo(ByVal CodigoProyecto As Integer _
                                        , ByVal CodigoGrupoVisita As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_VISITAS, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@CodigoGrupoVisita", CodigoGrupoVisita)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Deletes one visit group identified by project and group code. The row count returned is
    ''' whatever the procedure reports.
    ''' </summary>
    Public Function EliminarGrupo(ByVal CodigoProyecto As Integer, _
                                    ByVal CodigoGrupoVisita As Integer) As Integer
        Dim acceso As New SqlCommand(spSPD_GRUPO_VISITA, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoGrupoVisita").Value = CodigoGrupoVisita

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    Public Function EditarGrupo(ByVal CodigoProyecto As Integer, _
                                   ByVal CodigoGrupoVisita As Integer, _
                                   ByVal Descripcion As String, _
                                   ByVal Orden As Integer, _
                                   ByVal Usuario As String, _
                                   ByVal Estado As Integer) As Integer
        Dim acceso As New SqlCommand(spSPU_GRUPO_VISITA, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoGrupoVisita").Value = CodigoGrupoVisita

            ' The description is VarChar(100) and the order is an int, matching the parameter
            ' declarations in InsertarGrupo.
            acceso.Parameters.Add(New SqlParameter("@DescripcionGrupoVisita", SqlDbType.VarChar, 100))
            acceso.Parameters("@DescripcionGrupoVisita").Value = Descripcion

            acceso.Parameters.Add(New SqlParameter("@OrdenGrupoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@OrdenGrupoVisita").Value = Orden

            acceso.Parameters.Add(New SqlParameter("@UsuarioCreacion", SqlDbType.VarChar, 10))
            acceso.Parameters("@UsuarioCreacion").Value = Usuario

            acceso.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4))
            acceso.Parameters("@Estado").Value = Estado

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Takes the same arguments as EditarGrupo, so the caller chooses the new group's code. The
    ''' group's order and state travel as ints.
    ''' </summary>
    Public Function InsertarGrupo(ByVal CodigoProyecto As Integer, _
                                    ByVal CodigoGrupoVisita As Integer, _
                                    ByVal Descripcion As String, _
                                    ByVal Orden As Integer, _
                                    ByVal Usuario As String, _
                                    ByVal Estado As Integer) As Integer
        Dim acceso As New SqlCommand(spSPI_GRUPO_VISITA, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@CodigoGrupoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoGrupoVisita").Value = CodigoGrupoVisita

            acceso.Parameters.Add(New SqlParameter("@DescripcionGrupoVisita", SqlDbType.VarChar, 100))
            acceso.Parameters("@DescripcionGrupoVisita").Value = Descripcion

            acceso.Parameters.Add(New SqlParameter("@OrdenGrupoVisita", SqlDbType.Int, 4))
            acceso.Parameters("@OrdenGrupoVisita").Value = Orden

            acceso.Parameters.Add(New SqlParameter("@UsuarioCreacion", SqlDbType.VarChar, 10))
            acceso.Parameters("@UsuarioCreacion").Value = Usuario

            acceso.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4))
            acceso.Parameters("@Estado").Value = Estado

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Lists the visit groups of one project. The result feeds the group codes that the visit
    ''' methods above require.
    ''' </summary>
    Public Function ListarGrupos(ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_GRUPO_VISITA_PROYECTO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function
    ''' <summary>
    ''' Unlike InsertarProyecto, this takes a state but no language id. The short description is
    ''' VarChar(100), the long description VarChar(200), and the user VarChar(10).
    ''' </summary>
    Public Function EditarProyecto(ByVal CodigoProyecto As Integer, _
                                   ByVal DescripcionCorta As String, _
                                   ByVal DescripcionProyecto As String, _
                                   ByVal CodigoUsuario As String, _
                                   ByVal Estado As Integer) As Integer
        Dim acceso As New SqlCommand(spSPU_PROYECTO, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@DescripcionCorta", SqlDbType.VarChar, 100))
            acceso.Parameters("@DescripcionCorta").Value = DescripcionCorta

            acceso.Parameters.Add(New SqlParameter("@DescripcionProyecto", SqlDbType.VarChar, 200))
            acceso.Parameters("@DescripcionProyecto").Value = DescripcionProyecto

            acceso.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10))
            acceso.Parameters("@CodigoUsuario").Value = CodigoUsuario

            acceso.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4))
            acceso.Parameters("@Estado").Value = Estado

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the rows for a single project code, or an empty table if the code is unknown. Any
    ''' exception from Fill propagates to the caller.
    ''' </summary>
    Public Function ObtenerProyecto(ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PROYECTO_UNICO, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' The caller supplies the project code. No state is sent here, so any initial state comes from
    ''' the procedure itself.
    ''' </summary>
    Public Function InsertarProyecto(ByVal CodigoProyecto As Integer, _
                                           ByVal DescripcionCorta As String, _
                                           ByVal DescripcionProyecto As String, _
                                           ByVal Idioma As String, _
                                           ByVal CodigoUsuario As String) As Integer
        Dim acceso As New SqlCommand(spSPI_PROYECTO, cn)
        Try
            cn.Open()
            Dim tx As SqlTransaction
            tx = cn.BeginTransaction
            acceso.Transaction = tx
            acceso.CommandType = CommandType.StoredProcedure

            acceso.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4))
            acceso.Parameters("@CodigoProyecto").Value = CodigoProyecto

            acceso.Parameters.Add(New SqlParameter("@DescripcionCorta", SqlDbType.VarChar, 100))
            acceso.Parameters("@DescripcionCorta").Value = DescripcionCorta

            acceso.Parameters.Add(New SqlParameter("@DescripcionProyecto", SqlDbType.VarChar, 200))
            acceso.Parameters("@DescripcionProyecto").Value = DescripcionProyecto

            ' Declared VarChar(2), so the language id is sent as a code of at most two characters.
            acceso.Parameters.Add(New SqlParameter("@IdIdioma", SqlDbType.VarChar, 2))
            acceso.Parameters("@IdIdioma").Value = Idioma

            acceso.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10))
            acceso.Parameters("@CodigoUsuario").Value = CodigoUsuario

            acceso.Transaction = tx
            Dim result As Integer = acceso.ExecuteNonQuery
            tx.Commit()
            cn.Close()
            Return result
        Catch ex1 As SqlException
            Dim msg As String
            msg = ex1.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            Dim msg As String
            msg = ex.Message.ToString
            cn.Close()
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Lists the projects for one organization code. ListarOrganizacion supplies the codes that
    ''' this method accepts.
    ''' </summary>
    Public Function ListarProyectoOrganizacion(ByVal CodigoOrganizacion As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_PROYECTO_ORGANIZACION, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoOrganizacion", CodigoOrganizacion)
        da.Fill(dt)
        Return dt
    End Function

#End Region


#Region "Consultas geografia"

#Region "STORED PROCEDURES"

    ''' <summary>
    ''' The constant's name differs from the procedure name it holds, SPS_GEO_PACIENTEMAPA, so
    ''' search by the string when tracing calls.
    ''' </summary>
    Const spSPS_GEO_PROYECTO_PTIDMAPA As String = "SPS_GEO_PACIENTEMAPA"
    Const spSPS_GEO_FECHA As String = "SPS_GEO_FECHA_PRIMER_REG"
#End Region


    Public Function ListarGeo_PTIDMAPA(ByVal PTID As String, _
                                      ByVal CodigoProyecto As Integer _
                                      , ByVal strFechaGeoInicio As String _
                                      , ByVal strFechaGeoFin As String _
                                      , ByVal distrito As String) As DataTable
        Dim da As New SqlDataAdapter(spSPS_GEO_PROYECTO_PTIDMAPA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@PTID", PTID)
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.SelectCommand.Parameters.AddWithValue("@FECHA_GEOINI", strFechaGeoInicio)
        da.SelectCommand.Parameters.AddWithValue("@FECHA_GEOFIN", strFechaGeoFin)
        da.SelectCommand.Parameters.AddWithValue("@DISTRITO", distrito)

        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Reads by project code through SPS_GEO_FECHA_PRIMER_REG and returns the resulting rows.
    ''' </summary>
    Public Function ListarGeo_fecha(ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter(spSPS_GEO_FECHA, cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Unlike the other methods, the procedure name is written inline here instead of coming from a
    ''' constant. It takes only the project code.
    ''' </summary>
    Public Function ListarDistrito(ByVal CodigoProyecto As Integer) As DataTable
        Dim da As New SqlDataAdapter("SPS_GEO_DISTRITO_PROY", cn)
        Dim dt As New DataTable
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        da.Fill(dt)
        Return dt
    End Function

#End Region

End Class
