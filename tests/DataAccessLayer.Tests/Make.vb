' Rows that many tests need, made through the classes with fresh codes.
Public Module Make
    Public Function NewProject() As Integer
        Dim code = Fresh.Code()
        ' The short name is "P" plus the last six digits of the code, so 1234567890 gives P567890.
        Assert.Equal(1, New CDProyecto().InsertarProyecto(code, "P" & Right(code.ToString(), 6), "Proyecto " & code, "es", "u"))
        Return code
    End Function

    Public Function NewSite(Optional org As Integer = 1) As Integer
        Dim name = Fresh.Text("S")
        Assert.Equal(1, New CDLocal().InsertarLocal(org, "Sede " & name, name))
        ' InsertarLocal returns no code, so the new site is found again by its unique fresh short
        ' name in the organization's list.
        Return CInt(New CDLocal().ListarSede(org).Select("DescripcionCorta = '" & name & "'")(0)("CodigoLocal"))
    End Function

    Public Function NewUser(site As Integer, Optional estado As Integer = 1, Optional condiPass As Integer = 1) As (Code As String, Login As String)
        Dim login = Fresh.Text("u"), us As New CDUsuario()
        Assert.Equal(1, us.InsertarUsuario(site, login, "Nombre " & login, "Apodo", "NN", login & "@x.org", condiPass, estado))
        ' Likewise, the user's code is found by its unique login in the site's user list.
        Return (us.ListarUsuariosLocal(site).Select("LoginUsuario = '" & login & "'")(0)("CodigoUsuario").ToString(), login)
    End Function
End Module
