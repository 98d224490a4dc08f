Imports <xmlns="http://www.tempuri.org/Service1.asmx">

Public Class EmpresaTests

    <Fact>
    Public Sub GetEmpr_ReturnsTheCompaniesOfTheLedger()
        ' A file of another program in the service's temp folder, run/tmp beside the databases.
        Dim ajeno = IO.Path.GetFullPath(Ruta("../../run/tmp/ajeno.txt"))
        ' The file is written before the call so the check after it can show that reading the
        ' companies leaves other programs' files in the temp folder alone.
        IO.File.WriteAllText(ajeno, "")
        ' Company 1 is the one Usuario() puts in empEjercicio by default.
        Dim emp = Empresas(1)
        Assert.True(IO.File.Exists(ajeno))
        Assert.Equal("Empresa de ejemplo", emp.<Nombre>.Value)
        Assert.Equal("2026", emp.<AnyEjercicio>.Value)
        Assert.Equal("false", emp.<EjerCerrado>.Value)
    End Sub

    <Fact>
    Public Sub UpdateEmpresa_InsertsWithTheAddressThenUpdatesAndDeletes()
        ' Each UpdateEmpresa call answers with the text "true" or "false"; the steps run in order
        ' on company 101: insert, change the name and year, then delete.
        Assert.Equal("true", Result("UpdateEmpresa", Usuario(), Empresa(101, 2026)))
        Assert.Equal("Calle Mayor 3", Empresas(101).<Domicilio>.Value)
        Assert.Equal("Alcoy", Empresas(101).<Poblacion>.Value)

        Assert.Equal("true", Result("UpdateEmpresa", Usuario(), Empresa(101, 2027, "modified", "Otro nombre")))
        Assert.Equal("Otro nombre 2027", Empresas(101).<Nombre>.Value & " " & Empresas(101).<AnyEjercicio>.Value)

        Assert.Equal("true", Result("UpdateEmpresa", Usuario(), Empresa(101, 2027, "delete")))
        Assert.Null(Empresas(101))
        ' A second delete finds no row and answers "false".
        Assert.Equal("false", Result("UpdateEmpresa", Usuario(), Empresa(101, 2027, "delete")))
    End Sub

    <Fact>
    Public Sub UpdateEmpresa_ModifiedWithoutARowInsertsIt()
        Assert.Equal("true", Result("UpdateEmpresa", Usuario(), Empresa(102, 2026, "modified")))
        Assert.Equal("Calle Mayor 3", Empresas(102).<Domicilio>.Value)
    End Sub
End Class
