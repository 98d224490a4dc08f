Imports <xmlns="http://www.tempuri.org/Service1.asmx">

Public Class UsuarioTests

    <Fact>
    Public Sub GetDatosUsuario_FillsTheUsersConfig()
        ' getDatosUsuario takes an sDummy argument and returns the filled usuario element beside
        ' its "true" result.
        Dim response = [Call]("getDatosUsuario", Usuario(user:="vacio", psw:="vacio"), Arg("sDummy", ""))
        Assert.Equal("true", response.<getDatosUsuarioResult>.Value)
        Assert.Equal("idioma=es", response.<usuario>.<config>.Value)
    End Sub

    <Fact>
    Public Sub UpdateDatosUsuario_SavesTheConfig()
        Dim u = Usuario()
        u.Add(<config>moneda=EUR</config>)
        ' UpdateDatosUsuario answers "1" rather than "true"; the saved config is then read back
        ' with a fresh usuario element.
        Assert.Equal("1", Result("UpdateDatosUsuario", u))
        Assert.Equal("moneda=EUR", [Call]("getDatosUsuario", Usuario(), Arg("sDummy", "")).<usuario>.<config>.Value)
    End Sub

    <Fact>
    Public Sub AWrongPasswordOrAUserWithoutTheRightIsRefused()
        ' A wrong password and a user without the right both get the same fault from getEmpr and
        ' getUltimoAsiento, while getConnContaCynebex answers with an empty string instead of a
        ' fault.
        For Each u In {Usuario(psw:="mala"), Usuario(user:="sinderecho", psw:="sinderecho")}
            Assert.Contains("Usuario o contrasenya no válido.", Fault("getEmpr", u))
            Assert.Contains("Usuario o contrasenya no válido.", Fault("getUltimoAsiento", u, Arg("emp", 1)))
            Assert.Equal("", Result("getConnContaCynebex", u))
        Next
        Dim usuarios = Ruta("WebFraContaUsers.mdb")
        Assert.Contains("no obtuvieron ninguna fila", Fault("getDatosUsuario", Usuario(psw:="mala"), Arg("sDummy", "")))
        Assert.Equal(0, Abiertos(usuarios))
    End Sub

    <Fact>
    Public Sub GetRutaContaCynebex_IsTheLedgerInTheDatabaseFolderBesideTheSite()
        Dim ruta = Result("GetRutaContaCynebex", Usuario())
        Assert.EndsWith("\database\Solvavio\ContaCynebex.mdb", ruta)
        ' The returned path uses backslashes, so they are turned into slashes to read the file
        ' here; the first 15 bytes are the SQLite file header.
        Assert.Equal("SQLite format 3", Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(ruta.Replace("\", "/")), 0, 15))
    End Sub

    <Fact>
    Public Sub GetConnContaCynebex_OpensTheLedgerFile()
        ' The connection string is the Jet provider prefix followed by the same path that
        ' GetRutaContaCynebex returns.
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Result("GetRutaContaCynebex", Usuario()),
                     Result("getConnContaCynebex", Usuario()))
        ' Each caller gets its own ledger, though the service's first caller was on its own machine (tests/run.sh).
        Assert.EndsWith("\Solvavio\Vacia.mdb", Result("getConnContaCynebex", Usuario(user:="vacio", psw:="vacio")))
    End Sub
End Class
