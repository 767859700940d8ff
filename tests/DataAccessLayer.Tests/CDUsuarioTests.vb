''' <summary>
''' Exercises CDUsuario's sign-in, password, account, project, service, role and next-code calls.
''' Each test builds its own sites and users through Make, so no test reads rows that another test
''' made. Every call goes through the one CDUsuario held in us, and results are checked as DataTable
''' row counts, column values or returned integers. Order matters within tests: a password change
''' must come before the sign-in checks that expect the new password, and a reset before those
''' expecting the login again.
''' </summary>
Public Class CDUsuarioTests
    Private ReadOnly us As New CDUsuario()

    Private Function SignsIn(login As String, pwd As String) As Boolean
        ' Counts as signed in only when exactly one row comes back; the IP passed here is never
        ' checked.
        Return us.ValidaUsuario(login, pwd, "10.0.0.1").Rows.Count = 1
    End Function

    <Fact>
    Public Sub U1_SignIn()
        Dim site = NewSite(1)
        Dim a = NewUser(site), b = NewUser(site)
        ' A user just made by NewUser is expected to sign in with its login as its password.
        Dim row = us.ValidaUsuario(a.Login, a.Login, "10.1.1.1").Rows(0)
        Assert.Equal(a.Code, row("CodigoUsuario").ToString())
        ' The row echoes whichever IP the call was given, here 10.1.1.1.
        Assert.Equal("10.1.1.1", row("IP").ToString())
        Assert.Equal(b.Code, us.ValidaUsuario(b.Login, b.Login, "10.1.1.2").Rows(0)("CodigoUsuario").ToString())
        ' SeleccionaUsuario finds the user by code rather than login and likewise echoes its IP
        ' argument.
        row = us.SeleccionaUsuario(a.Code, "10.2.2.2").Rows(0)
        Assert.Equal(a.Login, row("LoginUsuario").ToString())
        Assert.Equal("10.2.2.2", row("IP").ToString())
        us.AsignarPermiso(a.Code, 2)
        us.AsignarPermiso(a.Code, 3)
        us.AsignarPermiso(b.Code, 2)
        ' Menu rows are not one per permission: a, holding permissions 2 and 3, expects 3 rows,
        ' while b, holding only 2, expects 2.
        Assert.Equal(3, us.GetMenuData(a.Code).Rows.Count)
        Assert.Equal(2, us.GetMenuData(b.Code).Rows.Count)
        Dim sites = us.ListarLocalUsuario(a.Code)
        Assert.Equal(1, sites.Rows.Count)
        ' The user is listed under exactly the site it was created in.
        Assert.Equal(site, CInt(sites.Rows(0)("CodigoLocal")))
    End Sub

    <Fact>
    Public Sub U2_Passwords()
        Dim site = NewSite(1)
        Dim u = NewUser(site)
        Assert.True(SignsIn(u.Login, u.Login))
        ' With the right current password, still the login, and "nueva123" as the new one, both
        ' flags come back as 1.
        Dim v = us.ValidaPassword(u.Login, "nueva123", u.Code, site).Rows(0)
        Assert.Equal(1, CInt(v("AnteriorCorrecta")))
        Assert.Equal(1, CInt(v("NuevaAceptable")))
        ' An unknown login with the short "abc" fails both checks, giving 0 and 0.
        v = us.ValidaPassword("mala", "abc", u.Code, site).Rows(0)
        Assert.Equal(0, CInt(v("AnteriorCorrecta")))
        Assert.Equal(0, CInt(v("NuevaAceptable")))
        Assert.Equal(1, CInt(us.CambiarClave(u.Code, u.Login, "nueva123").Rows(0)("Resultado")))
        Assert.True(SignsIn(u.Login, "nueva123"))
        Assert.False(SignsIn(u.Login, u.Login))
        ' Changing the password clears CondiPass from the 1 that NewUser set to 0.
        Assert.Equal(0, CInt(us.GetUsuario(u.Code).Rows(0)("CondiPass")))
        ' GrabaPassword returns 1 and replaces the password outright, without being given the
        ' current one.
        Assert.Equal(1, us.GrabaPassword("otra4567", u.Code))
        Assert.True(SignsIn(u.Login, "otra4567"))
        Assert.False(SignsIn(u.Login, "nueva123"))
        ' ResetPassword sets CondiPass back to 1.
        Assert.Equal(1, us.ResetPassword(u.Code))
        Assert.Equal(1, CInt(us.GetUsuario(u.Code).Rows(0)("CondiPass")))
    End Sub

    <Fact>
    Public Sub U3_Accounts()
        ' Both sites sit in organization 2, so b can be moved from one to the other.
        Dim site = NewSite(2), other = NewSite(2)
        Dim a = NewUser(site), b = NewUser(site, condiPass:=0)
        Dim u = us.GetUsuario(a.Code).Rows(0)
        Assert.Equal(a.Login, u("LoginUsuario").ToString())
        Assert.Equal(1, CInt(u("CondiPass")))
        Assert.Equal(0, CInt(us.GetUsuario(b.Code).Rows(0)("CondiPass")))
        Assert.Equal(2, us.ListarUsuariosLocal(site).Rows.Count)
        ' Moving b to other drops site's user count from 2 to 1 and gives other its first user.
        Assert.Equal(1, us.EditarUsuario(b.Code, other, b.Login, "Otro nombre", "Ap", "ON", "o@x.org", 1))
        Assert.Equal("Otro nombre", us.GetUsuario(b.Code).Rows(0)("NombreUsuario").ToString())
        Assert.Equal(1, us.ListarUsuariosLocal(site).Rows.Count)
        Assert.Equal(1, us.ListarUsuariosLocal(other).Rows.Count)
        ' A login that is already taken is refused with -1 instead of adding a second row.
        Assert.Equal(-1, us.InsertarUsuario(site, a.Login, "Dup", "D", "D", "d@x.org", 1, 1))
        ' ExisteUsuario takes an integer code, hence the CInt on the string code; -1 is never a
        ' code that NewUser returns.
        Assert.Equal(1, CInt(us.ExisteUsuario(CInt(a.Code)).Rows(0)("Existe")))
        Assert.Equal(0, CInt(us.ExisteUsuario(-1).Rows(0)("Existe")))
        Assert.Equal(1, CInt(us.ExisteUsuario2(b.Login).Rows(0)("Existe")))
        ' A freshly generated login cannot exist yet, so Existe is 0.
        Assert.Equal(0, CInt(us.ExisteUsuario2(Fresh.Text("nadie")).Rows(0)("Existe")))
    End Sub

    <Fact>
    Public Sub U4_Projects()
        Dim u = NewUser(NewSite(1))
        Dim p1 = NewProject(), p2 = NewProject()
        Assert.Equal(1, us.AsignarProyecto(u.Code, p1))
        Assert.Equal(1, us.AsignarProyecto(u.Code, p2))
        Assert.Equal(2, us.ListarProyectosAsignados(u.Code).Rows.Count)
        ' Linking p2 to organization 2 through CDLocal makes it the only one of the user's two
        ' projects returned for that organization.
        Assert.Equal(1, New CDLocal().AsignarProyecto(2, p2))
        Dim inOrg = us.ListarProyectosUsuario(2, u.Code)
        Assert.Equal(1, inOrg.Rows.Count)
        Assert.Equal(p2, CInt(inOrg.Rows(0)("CodigoProyecto")))
        ' QuitarProyectos returns how many links it removed, here both.
        Assert.Equal(2, us.QuitarProyectos(u.Code))
        Assert.Equal(0, us.ListarProyectosAsignados(u.Code).Rows.Count)
    End Sub

    <Fact>
    Public Sub U5_Services()
        Dim site = NewSite(1)
        Dim u = NewUser(site)
        ' Service counts follow the site's organization: 3 for organization 1, 2 for organization
        ' 2.
        Assert.Equal(3, us.ListarServicios(site).Rows.Count)
        Assert.Equal(2, us.ListarServicios(NewSite(2)).Rows.Count)
        Assert.Equal(1, us.AsignarServicio(u.Code, 1))
        Assert.Equal(1, us.AsignarServicio(u.Code, 3))
        Assert.Equal(2, us.ListarServiciosAsignados(u.Code).Rows.Count)
        ' QuitarServicios returns the number of links it removed.
        Assert.Equal(2, us.QuitarServicios(u.Code))
        Assert.Equal(0, us.ListarServiciosAsignados(u.Code).Rows.Count)
    End Sub

    <Fact>
    Public Sub U6_Roles()
        Dim u = NewUser(NewSite(1))
        Assert.True(us.ListarPermisos().Rows.Count >= 3)
        Assert.Equal(1, us.AsignarPermiso(u.Code, 1))
        Assert.Equal(1, us.AsignarPermiso(u.Code, 3))
        ' Assigning the same permission twice is refused with -1, so the list below holds 2 rows,
        ' not 3.
        Assert.Equal(-1, us.AsignarPermiso(u.Code, 3))
        Dim roles = us.ListarPermisosAsignados(u.Code)
        Assert.Equal(2, roles.Rows.Count)
        ' The first listed role is expected to be Administrador.
        Assert.Equal("Administrador", roles.Rows(0)("Descripcion").ToString())
        Assert.Equal(2, us.QuitarPermisos(u.Code))
        Assert.Equal(0, us.ListarPermisosAsignados(u.Code).Rows.Count)
    End Sub

    <Fact>
    Public Sub U7_NextCode()
        Dim site = NewSite(1), proj = NewProject(), pr As New CDProyecto()
        ' A project and site pair with no PTID yet gives an empty table.
        Assert.Equal(0, us.GetAutogeneradoPTID(proj, site).Rows.Count)
        For Each n In {"P10", "P2", "P3"}
            Assert.Equal(1, pr.InsertarPTID(site, proj, n))
        Next
        ' The next code goes by number: of P10, P2 and P3 it is P2, whereas both text order and
        ' insertion order would give P10.
        Assert.Equal("P2", us.GetAutogeneradoPTID(proj, site).Rows(0)("Codigo").ToString())
        Assert.True(New CDRespuesta().InsertarCabecera("P2", "2024-01-15", 1, 1, "Paciente", Nothing, site, proj, "1", 1, 1) > 0)
        ' Once a header uses P2, that code is skipped and P3 comes next.
        Assert.Equal("P3", us.GetAutogeneradoPTID(proj, site).Rows(0)("Codigo").ToString())
    End Sub

    <Fact>
    Public Sub SignIn_Rules()
        Dim site = NewSite(1)
        Dim u = NewUser(site), off = NewUser(site, 0)
        Assert.False(SignsIn(u.Login, "wrong"))
        ' A user created with estado 0 cannot sign in, even with the right password.
        Assert.False(SignsIn(off.Login, off.Login))
        ' A wrong current password gives Resultado 0 and leaves the login as the password, as the
        ' next two checks show.
        Assert.Equal(0, CInt(us.CambiarClave(u.Code, "wrong", "nueva123").Rows(0)("Resultado")))
        Assert.True(SignsIn(u.Login, u.Login))
        Assert.False(SignsIn(u.Login, "nueva123"))
        Assert.Equal(1, CInt(us.CambiarClave(u.Code, u.Login, "nueva123").Rows(0)("Resultado")))
        ' The reset makes the login the password again, and "nueva123" stops working.
        Assert.Equal(1, us.ResetPassword(u.Code))
        Assert.True(SignsIn(u.Login, u.Login))
        Assert.False(SignsIn(u.Login, "nueva123"))
    End Sub
End Class
