' Reads project rows and patient image rows through two parameterless stored procedures, each
' filling a new DataTable over the instance's single SqlConnection, which is built from the
' eConnectionString setting.
Imports System.Configuration
Imports System.Data.SqlClient
Public Class ProjectImageData
    Private Conn As String = ConfigurationManager.AppSettings("eConnectionString")
    Private cn As New SqlConnection(Conn)
    Private Const spSPS_ListarProyecto As String = "SPS_PROYECTOS_PROYECTO"
    Private Const spSPS_SELECCIONAUSUARIO As String = "SPS_SELECCIONAUSUARIO"
    Private Const spSPS_PACIENTE_IMAG As String = "SPS_PACIENTE_IMAGE"
    ''' <summary>
    ''' Fill opens and closes cn by itself, and nothing is caught, so a database error reaches the
    ''' caller.
    ''' </summary>
    Public Function ListarProyecto() As DataTable
        Dim sqlDa As New SqlDataAdapter(spSPS_ListarProyecto, cn)
        Dim dtProyecto As New DataTable

        sqlDa.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlDa.Fill(dtProyecto)
        Return (dtProyecto)
    End Function


    Public Function ListarPacienteImag() As DataTable
        Dim sqlDa As New SqlDataAdapter(spSPS_PACIENTE_IMAG, cn)
        Dim dtPacienteImage As New DataTable

        sqlDa.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlDa.Fill(dtPacienteImage)
        Return (dtPacienteImage)
    End Function

End Class
