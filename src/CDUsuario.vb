' Wraps the user-related stored procedures of a SQL Server database: login checks, password
' handling, user maintenance, and the linking of projects, services and roles to a user. Every
' method works on the single SqlConnection held by the instance, which is built from the
' eConnectionString app setting. Read methods fill a new DataTable through a SqlDataAdapter and
' let database errors reach the caller. Write methods open the connection, run one procedure
' inside their own transaction, commit, and return either ExecuteNonQuery's count or -1 after
' catching any exception. Calls on one instance are meant to run one after another, because a
' write method that calls Open on an already open connection throws and ends in its -1 path.
Imports System.Configuration
Imports System.Data.SqlClient

Public Class CDUsuario
    ''' <summary>
    ''' Read once for each instance. If the key is missing, the value is Nothing, and the error only
    ''' shows up when a method first opens or fills through cn.
    ''' </summary>
    Private Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    ''' <summary>
    ''' One connection shared by every method here. Fill opens and closes it by itself when it is
    ''' closed, while the write methods open and close it explicitly.
    ''' </summary>
    Private cn As New SqlConnection(Conn)

    ''' <summary>
    ''' Each constant is passed as the command text of a call with CommandType.StoredProcedure, so
    ''' it must match a procedure name in the database.
    ''' </summary>
    Private Const spSPS_VERIFICAUSUARIO As String = "SPS_VERIFICAUSUARIO"
    Private Const spSPS_SELECCIONAUSUARIO As String = "SPS_SELECCIONAUSUARIO"
    Private Const spSPS_ValidaContrasena As String = "SPS_ValidaContrasena"
    Private Const spSPU_GrabaContrasena As String = "SPU_GrabaContrasena"
    Private Const spSPS_PROYECTO_USUARIO As String = "SPS_PROYECTO_USUARIO"
    Private Const spSPS_USUARIO_LOCAL As String = "SPS_USUARIO_LOCAL"
    Private Const spSPU_RESET_PASSWORD As String = "SPU_RESET_PASSWORD"
    Private Const spSPS_USUARIO As String = "SPS_USUARIO"
    Private Const spSPU_USUARIO As String = "SPU_USUARIO"
    Private Const spSPI_USUARIO As String = "SPI_USUARIO"

    Private Const spSPS_PERMISOS_USUARIO As String = "SPS_PERMISOS_USUARIO"
    Private Const spSPD_PERMISOS_USUARIO As String = "SPD_PERMISOS_USUARIO"
    Private Const spSPI_PERMISOS_USUARIO As String = "SPI_PERMISOS_USUARIO"

    Private Const spSPS_SERVICIOS_USUARIO As String = "SPS_SERVICIOS_USUARIO"
    Private Const spSPD_SERVICIOS_USUARIO As String = "SPD_SERVICIOS_USUARIO"
    Private Const spSPI_SERVICIOS_USUARIO As String = "SPI_SERVICIOS_USUARIO"

    Private Const spSPS_PERMISOS As String = "SPS_PERMISOS"
    Private Const spSPS_SERVICIO_LOCAL As String = "SPS_SERVICIO_LOCAL"

    Private Const spSPS_ASIGNAR_PROYECTOS_USUARIO As String = "SPS_ASIGNAR_PROYECTOS_USUARIO"
    Private Const spSPD_PROYECTOS_USUARIO As String = "SPD_PROYECTOS_USUARIO"
    Private Const spSPI_PROYECTOS_USUARIO As String = "SPI_PROYECTOS_USUARIO"

    Private Const spSPS_AUTOGENERAR_CODIGO As String = "SPS_AUTOGENERAR_CODIGO"

    Private Const spSPS_LISTAR_MENU_OPCIONES_USUARIO As String = "SPS_LISTAR_MENU_OPCIONES_USUARIO"

    Private Const spSPS_EXISTE_USUARIO As String = "SPS_EXISTE_USUARIO"

    Private Const spSPU_CAMBIAR_CLAVE As String = "SPU_CAMBIAR_CLAVE"

    ''' <summary>
    ''' Takes the user code as a String, so AddWithValue sends it as NVarChar, whereas ExisteUsuario
    ''' takes an Integer and sends Int. The rows come back without interpretation, so callers read
    ''' existence from the table's content.
    ''' </summary>
    Public Function ExisteUsuario2(ByVal CodigoUsuario As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_EXISTE_USUARIO2, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        ' There is no Try here, so a SqlException reaches the caller instead of an empty table.
        sqlDA.Fill(dt)

        Return dt

    End Function

    ''' <summary>
    ''' Declared after ExisteUsuario2 uses it, which VB allows for class members.
    ''' </summary>
    Private Const spSPS_EXISTE_USUARIO2 As String = "SPS_EXISTE_USUARIO2"

    ''' <summary>
    ''' Sends the user code with the old and new password and returns the procedure's rows as they
    ''' are. Any check that the old password matches is done by the procedure, and no client-side
    ''' transaction wraps this call.
    ''' </summary>
    Public Function CambiarClave(ByVal CodigoUsuario As String, ByVal ContrasenaAnterior As String, ByVal NuevaContrasena As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPU_CAMBIAR_CLAVE, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        sqlDA.SelectCommand.Parameters.AddWithValue("@ContrasenaAnterior", ContrasenaAnterior)
        sqlDA.SelectCommand.Parameters.AddWithValue("@NuevaContrasena", NuevaContrasena)
        sqlDA.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Same lookup pattern as ExisteUsuario2 but against SPS_EXISTE_USUARIO with an Integer code. A
    ''' caller holding the code as text must convert it first, for example "0042" becomes 42.
    ''' </summary>
    Public Function ExisteUsuario(ByVal CodigoUsuario As Integer) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_EXISTE_USUARIO, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        sqlDA.Fill(dt)

        Return dt

    End Function

    ''' <summary>
    ''' The table has no schema until Fill runs, so its columns come entirely from the menu
    ''' procedure's result set for this user.
    ''' </summary>
    Public Function GetMenuData(ByVal CodigoUsuario As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_LISTAR_MENU_OPCIONES_USUARIO, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        sqlDA.Fill(dt)

        Return dt
    End Function


    ''' <summary>
    ''' Both codes go as Int. The generated value comes back as rows in the table rather than as an
    ''' output parameter, so callers must read it from those rows.
    ''' </summary>
    Public Function GetAutogeneradoPTID(ByVal CodigoProyecto As Integer, ByVal CodigoLocal As Integer) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_AUTOGENERAR_CODIGO, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoProyecto", CodigoProyecto)
        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)


        sqlDA.Fill(dt)

        Return dt
    End Function

#Region "Asignar proyectos"

    ''' <summary>
    ''' Inserts one user–project pair and returns the count or -1. Each call commits its own
    ''' transaction, so assigning several projects is a series of independent commits with no
    ''' rollback across them.
    ''' </summary>
    Function AsignarProyecto(ByVal CodigoUsuario As String, ByVal CodigoProyecto As Integer) As Integer
        Dim cms As New SqlCommand(spSPI_PROYECTOS_USUARIO, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try
            Me.cn.Open()
            ' BeginTransaction needs an already open connection, hence the order. A command
            ' without this transaction would throw on a connection that has a pending local
            ' transaction.
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            ' Size 10 means a longer user code is sent cut to its first 10 characters; for
            ' example, a 12-character code arrives as 10. EditarUsuario and ResetPassword use 50
            ' instead.
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cms.Parameters.Add(New SqlParameter("@CodigoProyecto", SqlDbType.Int, 4)).Value = CodigoProyecto
            cms.Transaction = TRAN
            ' Returns the affected-row count reported by the procedure. A procedure that sets
            ' NOCOUNT ON reports -1, the same number the catch blocks return.
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            Me.cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sends only the user code, so the procedure has no project code to narrow the removal by.
    ''' Used before a run of AsignarProyecto calls, the removal and the inserts commit separately.
    ''' </summary>
    Function QuitarProyectos(ByVal CodigoUsuario As String) As Integer

        Dim cms As New SqlCommand(spSPD_PROYECTOS_USUARIO, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try
            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            Me.cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Unlike the write methods, the user code goes through AddWithValue here, so it is sent as
    ''' NVarChar without the 10-character cut.
    ''' </summary>
    Public Function ListarProyectosAsignados(ByVal CodigoUsuario As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_ASIGNAR_PROYECTOS_USUARIO, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        sqlDA.Fill(dt)
        Return dt
    End Function

#End Region

#Region "Asignar servicios"
    ''' <summary>
    ''' Takes a local code rather than a user code, so the rows depend only on the local.
    ''' </summary>
    Public Function ListarServicios(ByVal CodigoLocal As Integer) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_SERVICIO_LOCAL, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)

        sqlDA.Fill(dt)

        Return dt
    End Function

    ''' <summary>
    ''' Takes no parameters, so every row the permissions procedure yields is returned unfiltered.
    ''' </summary>
    Public Function ListarPermisos() As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_PERMISOS, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlDA.Fill(dt)

        Return dt
    End Function

    ''' <summary>
    ''' Same open, begin, execute and commit sequence as AsignarProyecto. The service type is an Int
    ''' with no explicit size, which makes no difference for a fixed-length type.
    ''' </summary>
    Function AsignarServicio(ByVal CodigoUsuario As String, ByVal CodigoTipoServicio As Integer) As Integer
        Dim cms As New SqlCommand(spSPI_SERVICIOS_USUARIO, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try
            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cms.Parameters.Add(New SqlParameter("@CodigoTipoServicio", SqlDbType.Int)).Value = CodigoTipoServicio
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            Me.cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Like QuitarProyectos, it sends only the user code in its own committed transaction. A result
    ''' of 0 means no rows were reported removed, which is distinct from the -1 failure value.
    ''' </summary>
    Function QuitarServicios(ByVal CodigoUsuario As String) As Integer

        Dim cms As New SqlCommand(spSPD_SERVICIOS_USUARIO, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try
            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            Me.cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Read side of AsignarServicio and QuitarServicios, returning the service rows linked to one
    ''' user.
    ''' </summary>
    Public Function ListarServiciosAsignados(ByVal CodigoUsuario As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_SERVICIOS_USUARIO, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        sqlDA.Fill(dt)
        Return dt
    End Function
#End Region

#Region "Asignar permisos"
    Function AsignarPermiso(ByVal CodigoUsuario As String, ByVal CodigoRol As Integer) As Integer
        Dim cms As New SqlCommand(spSPI_PERMISOS_USUARIO, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try
            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cms.Parameters.Add(New SqlParameter("@CodigoRol", SqlDbType.Int, 4)).Value = CodigoRol
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            Me.cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sends only the user code to the delete procedure. Nothing here checks the count, so 0
    ''' affected rows is returned as a normal result.
    ''' </summary>
    Function QuitarPermisos(ByVal CodigoUsuario As String) As Integer

        Dim cms As New SqlCommand(spSPD_PERMISOS_USUARIO, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try
            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 10)).Value = CodigoUsuario
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            Me.cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the role rows linked to one user, matching what AsignarPermiso inserts and
    ''' QuitarPermisos deletes.
    ''' </summary>
    Public Function ListarPermisosAsignados(ByVal CodigoUsuario As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_PERMISOS_USUARIO, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        sqlDA.Fill(dt)
        Return dt
    End Function
#End Region

#Region "Mantenimiento Usuario"

    ''' <summary>
    ''' No user code is passed, so any code for the new user comes from the procedure, and the
    ''' method returns only the row count, not that code. Each string is cut to its declared size;
    ''' for example, a 60-character login is sent as its first 50 characters.
    ''' </summary>
    Public Function InsertarUsuario(ByVal CodigoLocal As Integer, ByVal LoginUsuario As String, ByVal NombreUsuario As String,
                                    ByVal Sobrenombre As String, ByVal Iniciales As String, ByVal correo As String, ByVal condiPass As Integer, ByVal estado As Integer) As Integer

        Dim cms As New SqlCommand(spSPI_USUARIO, cn)
        Dim rpta As Integer
        Dim mensaje As String

        Try
            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4)).Value = CodigoLocal
            cms.Parameters.Add(New SqlParameter("@LoginUsuario", SqlDbType.VarChar, 50)).Value = LoginUsuario
            cms.Parameters.Add(New SqlParameter("@NombreUsuario", SqlDbType.VarChar, 150)).Value = NombreUsuario
            cms.Parameters.Add(New SqlParameter("@Sobrenombre", SqlDbType.VarChar, 50)).Value = Sobrenombre
            cms.Parameters.Add(New SqlParameter("@Iniciales", SqlDbType.VarChar, 50)).Value = Iniciales
            cms.Parameters.Add(New SqlParameter("@correo", SqlDbType.VarChar, 150)).Value = correo
            cms.Parameters.Add(New SqlParameter("@CondiPass", SqlDbType.Int, 4)).Value = condiPass
            cms.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4)).Value = estado
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Identifies the user by a code sized 50 and sends no CondiPass value, so within this class
    ''' CondiPass is only passed on insert.
    ''' </summary>
    Function EditarUsuario(ByVal CodigoUsuario As String, ByVal CodigoLocal As Integer, ByVal LoginUsuario As String, _
                           ByVal NombreUsuario As String, ByVal Sobrenombre As String, ByVal Iniciales As String, ByVal correo As String, ByVal Estado As Integer) As Integer


        Dim cms As New SqlCommand(spSPU_USUARIO, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try

            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 50)).Value = CodigoUsuario
            cms.Parameters.Add(New SqlParameter("@CodigoLocal", SqlDbType.Int, 4)).Value = CodigoLocal
            cms.Parameters.Add(New SqlParameter("@LoginUsuario", SqlDbType.VarChar, 50)).Value = LoginUsuario
            cms.Parameters.Add(New SqlParameter("@NombreUsuario", SqlDbType.VarChar, 150)).Value = NombreUsuario
            cms.Parameters.Add(New SqlParameter("@Sobrenombre", SqlDbType.VarChar, 50)).Value = Sobrenombre
            cms.Parameters.Add(New SqlParameter("@Iniciales", SqlDbType.VarChar, 50)).Value = Iniciales
            cms.Parameters.Add(New SqlParameter("@correo", SqlDbType.VarChar, 150)).Value = correo
            cms.Parameters.Add(New SqlParameter("@Estado", SqlDbType.Int, 4)).Value = Estado
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            cn.Close()
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' The code goes as NVarChar through AddWithValue, and the returned rows hold whatever columns
    ''' the user procedure selects.
    ''' </summary>
    Public Function GetUsuario(ByVal CodigoUsuario As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_USUARIO, cn)

        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)

        sqlDA.Fill(dt)

        Return dt

    End Function
#End Region

    ''' <summary>
    ''' Declared without an access modifier, which for a member of a class makes it Public.
    ''' </summary>
    Function ListarUsuariosLocal(ByVal CodigoLocal As Integer) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_USUARIO_LOCAL, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        sqlDA.Fill(dt)

        Return dt
    End Function

    ''' <summary>
    ''' Sends only the user code, so any new password value is chosen inside the procedure. A result
    ''' of 0 means no rows were reported changed.
    ''' </summary>
    Function ResetPassword(ByVal CodigoUsuario As String) As Integer
        Dim cms As New SqlCommand(spSPU_RESET_PASSWORD, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try
            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 50)).Value = CodigoUsuario
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            Me.cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Takes the new password before the user code. Stored-procedure parameters bind by name, so
    ''' the order of the Add calls doesn't matter, but callers must pass the arguments in this
    ''' order. A password longer than 50 characters is sent cut to 50.
    ''' </summary>
    Function GrabaPassword(ByVal newPassword As String, ByVal CodigoUsuario As String) As Integer
        Dim cms As New SqlCommand(spSPU_GrabaContrasena, cn)
        Dim rpta As Integer
        Dim mensaje As String
        Try
            Me.cn.Open()
            Dim TRAN As SqlTransaction = Me.cn.BeginTransaction()
            cms.Transaction = TRAN
            cms.CommandType = CommandType.StoredProcedure
            cms.Parameters.Add(New SqlParameter("@NuevaContrasena", SqlDbType.VarChar, 50)).Value = newPassword
            cms.Parameters.Add(New SqlParameter("@CodigoUsuario", SqlDbType.VarChar, 50)).Value = CodigoUsuario
            cms.Transaction = TRAN
            rpta = cms.ExecuteNonQuery
            TRAN.Commit()
            Me.cn.Close()
            Return rpta
        Catch ex As SqlException
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        Catch ex As Exception
            mensaje = ex.Message.ToString
            Me.cn.Close()
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sends the old and new password with the user and local codes to a read procedure and returns
    ''' its rows. It writes nothing itself, so it can be checked before GrabaPassword is called.
    ''' </summary>
    Public Function ValidaPassword(ByVal oldPwd As String, ByVal newPwd As String, ByVal CodigoUsuario As String, ByVal CodigoLocal As Integer) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_ValidaContrasena, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@ContrasenaAnterior", oldPwd)
        sqlDA.SelectCommand.Parameters.AddWithValue("@NuevaContrasena", newPwd)
        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoLocal", CodigoLocal)
        sqlDA.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Sends the login, password and client IP and returns the procedure's rows without reading
    ''' them, so success is decided by the caller from the table's content.
    ''' </summary>
    Public Function ValidaUsuario(ByVal user As String, ByVal password As String, ByVal IP As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_VERIFICAUSUARIO, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@LoginUsuario", user)
        sqlDA.SelectCommand.Parameters.AddWithValue("@ContrasenaUsuario", password)
        sqlDA.SelectCommand.Parameters.AddWithValue("@IP", IP)
        sqlDA.Fill(dt)
        Return dt
    End Function

    ''' <summary>
    ''' Sends the user code together with the IP. The result holds whatever columns the procedure
    ''' returns.
    ''' </summary>
    Public Function SeleccionaUsuario(ByVal codUsuario As String, ByVal IP As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_SELECCIONAUSUARIO, cn)
        Dim dtPERSONAL As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", codUsuario)
        sqlDA.SelectCommand.Parameters.AddWithValue("@IP", IP)
        sqlDA.Fill(dtPERSONAL)
        Return dtPERSONAL
    End Function

    ''' <summary>
    ''' Both values go through AddWithValue, so the organization is sent as Int and the user code as
    ''' NVarChar.
    ''' </summary>
    Function ListarProyectosUsuario(ByVal CodigoOrganizacion As Integer, ByVal CodigoUsuario As String) As DataTable
        Dim sqlDA As New SqlDataAdapter(spSPS_PROYECTO_USUARIO, cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoOrganizacion", CodigoOrganizacion)
        sqlDA.SelectCommand.Parameters.AddWithValue("@CodigoUsuario", CodigoUsuario)
        sqlDA.Fill(dt)
        Return dt
    End Function

    Public Function ListarLocalUsuario(ByVal Usuario As String) As DataTable
        Dim sqlDA As New SqlDataAdapter("SPS_X_OBTENER_USUARIO_LOCAL", cn)
        Dim dt As New DataTable
        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure

        sqlDA.SelectCommand.Parameters.AddWithValue("@Usuario", Usuario)
        sqlDA.Fill(dt)
        Return dt
    End Function

End Class
