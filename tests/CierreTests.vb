Imports <xmlns="http://www.tempuri.org/Service1.asmx">

Public Class CierreTests

    <Fact>
    Public Sub RenumerarAsientos_NumbersTheYearsEntriesInDateOrder()
        ' Debe 1 to 4 tags each line. Entry 2 (January) should become 1, entry 9 (February) 2, and
        ' both lines of entry 5 (March) 3, while entry 7, dated in 2025, keeps its number.
        NuevasLineas(Linea(141, 5, "2026-03-01", 5720000, 1, 0), Linea(141, 5, "2026-03-01", 7000000, 0, 1),
                     Linea(141, 2, "2026-01-01", 5720000, 2, 0), Linea(141, 9, "2026-02-01", 5720000, 3, 0),
                     Linea(141, 7, "2025-12-31", 5720000, 4, 0))
        Dim response = [Call]("RenumerarAsientos", Usuario(), Arg("numEmp", 141), Arg("anyo", 2026), Arg("sErr", ""))
        ' This call's result is checked as the text -1, not true as for the other services.
        Assert.Equal("-1", response.<RenumerarAsientosResult>.Value)
        Assert.Equal("", response.<sErr>.Value)
        Assert.Equal({"1 5720000 2 0", "2 5720000 3 0", "3 5720000 1 0", "3 7000000 0 1", "7 5720000 4 0"},
                     Lineas(141).Select(AddressOf Texto).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub RenumeraFacturas_NumbersTheIssuedInvoicesFromTheFirstGiven()
        ' The 4770000 lines with invoices 12, 15 and 15 should become 1, 2 and 3 from desdeFra 1,
        ' so the two 15s get distinct numbers; the line without an invoice stays 0 and the 4720000
        ' line keeps 15.
        NuevasLineas(Linea(142, 1, "2026-01-01", 4770000, 0, 21, factura:=12), Linea(142, 2, "2026-01-02", 4770000, 0, 21),
                     Linea(142, 3, "2026-01-03", 4770000, 0, 21, factura:=15), Linea(142, 4, "2026-01-04", 4770000, 0, 21, factura:=15),
                     Linea(142, 5, "2026-01-05", 4720000, 21, 0, factura:=15))
        Dim response = [Call]("renumeraFacturas", Usuario(), Arg("bEmitidas", True), Arg("numEmp", 142), Arg("desdeFra", 1), Arg("anyo", 2026), Arg("sErr", ""))
        Assert.Equal("true", response.<renumeraFacturasResult>.Value)
        Assert.Equal({"1", "0", "2", "3", "15"}, Lineas(142).<factura>.Select(Function(f) f.Value))
    End Sub

    <Fact>
    Public Sub BorrarUnEjercicio_DeletesEveryLineOfTheCompany()
        ' Company 143's lines of 2025 and 2026 both go, so no year is filtered; company 144 is
        ' untouched.
        NuevasLineas(Linea(143, 1, "2026-01-01", 5720000, 1, 0), Linea(143, 2, "2025-01-01", 5720000, 1, 0), Linea(144, 1, "2026-01-01", 5720000, 1, 0))
        Dim response = [Call]("BorrarUnEjercicio", Usuario(), Arg("numEmp", 143), Arg("sErr", ""))
        Assert.Equal("true", response.<BorrarUnEjercicioResult>.Value)
        Assert.Empty(Lineas(143))
        Assert.Single(Lineas(144))
    End Sub

    <Fact>
    Public Sub ClosingPostsRegularizationClosingAndOpeningAndCancellingUndoesIt()
        NuevaEmpresa(145, 2026)
        NuevaEmpresa(146, 2027)
        NuevasSubcuentas(1290000, 5720000, 6000000, 7000000)
        NuevasLineas(Linea(145, 1, "2026-03-01", 6000000, 1000, 0), Linea(145, 1, "2026-03-01", 5720000, 0, 1000),
                     Linea(145, 2, "2026-04-01", 5720000, 1500, 0), Linea(145, 2, "2026-04-01", 7000000, 0, 1500),
                     Linea(146, 4, "2027-01-02", 5720000, 10, 0))
        ' Snapshot taken before closing, so that cancelling can be checked to give back exactly
        ' these lines.
        Dim antes = Lineas(145).Select(AddressOf Texto).ToList()

        Dim response = [Call]("asientosRegularizacionYCierre", Usuario(), Arg("numEmp", 145), Arg("numEmpApertura", 146),
                              Arg("fchCierre", "2026-12-31T00:00:00"), Arg("fchApertura", "2027-01-01T00:00:00"), Arg("sErr", ""))
        Assert.Equal("true", response.<asientosRegularizacionYCierreResult>.Value)
        Assert.Equal("", response.<sErr>.Value)
        ' Regularization (3): groups 6 and 7 into 1290000. Closing (4): the balances of groups 1 to 6.
        Assert.Equal(antes.Concat({"3 6000000 0 1000", "3 7000000 1500 0", "3 1290000 0 500", "4 1290000 500 0", "4 5720000 0 500"}).OrderBy(Function(t) t),
                     Lineas(145).Select(AddressOf Texto).OrderBy(Function(t) t))
        ' The opening (entry 5) reverses the closing in company 146, numbered after its existing
        ' entry 4: 5720000's balance of 1500 − 1000 = 500 debit and the 500 result on 1290000.
        Assert.Equal({"4 5720000 10 0", "5 1290000 0 500", "5 5720000 500 0"}, Lineas(146).Select(AddressOf Texto).OrderBy(Function(t) t))
        Assert.True(Lineas(146).Where(Function(l) l.<asiento>.Value = "5").All(Function(l) l.<fecha>.Value = "2027-01-01T00:00:00"))
        Assert.Equal("true", Empresas(145).<EjerCerrado>.Value)

        ' Cancelling must remove entries 3 and 4 from 145 and entry 5 from 146, keep 146's own
        ' entry 4 and clear EjerCerrado.
        response = [Call]("cancelacionCierre", Usuario(), Arg("numEmp", 145), Arg("numEmpApertura", 146), Arg("sErr", ""))
        Assert.Equal("true", response.<cancelacionCierreResult>.Value)
        ' Compared unsorted, so the lines must also come back in their former order.
        Assert.Equal(antes, Lineas(145).Select(AddressOf Texto))
        Assert.Equal({"4 5720000 10 0"}, Lineas(146).Select(AddressOf Texto))
        Assert.Equal("false", Empresas(145).<EjerCerrado>.Value)

        ' Into a year that has no lines yet, the opening is its entry 1.
        response = [Call]("asientosRegularizacionYCierre", Usuario(), Arg("numEmp", 145), Arg("numEmpApertura", 147),
                          Arg("fchCierre", "2026-12-31T00:00:00"), Arg("fchApertura", "2027-01-01T00:00:00"), Arg("sErr", ""))
        ' Company 147 was never set up with NuevaEmpresa, and the closing succeeds again after the
        ' cancellation.
        Assert.Equal("true", response.<asientosRegularizacionYCierreResult>.Value)
        Assert.Equal({"1 1290000 0 500", "1 5720000 500 0"}, Lineas(147).Select(AddressOf Texto).OrderBy(Function(t) t))
    End Sub
End Class
