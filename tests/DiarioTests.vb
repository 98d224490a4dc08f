Imports <xmlns="http://www.tempuri.org/Service1.asmx">

Public Class DiarioTests

    <Fact>
    Public Sub GetUltimoAsiento_IsTheHighestEntryOfTheCompany()
        ' Entry 3 is the highest, even with no entry 2; company 122, with no lines, gives 0.
        NuevasLineas(Linea(121, 1, "2026-01-10", 5720000, 10, 0), Linea(121, 3, "2026-01-11", 5720000, 10, 0))
        Assert.Equal("3", Result("getUltimoAsiento", Usuario(), Arg("emp", 121)))
        Assert.Equal("0", Result("getUltimoAsiento", Usuario(), Arg("emp", 122)))
    End Sub

    <Fact>
    Public Sub GetUltimaFactura_IsTheHighestInvoiceOfIssuedOrReceivedVat()
        ' Invoices on 4770000 (issued) top out at 9, those on 4720000 (received) at 3; invoice 40
        ' on 4300000 counts for neither.
        NuevasLineas(Linea(123, 1, "2026-01-10", 4770000, 0, 21, factura:=5), Linea(123, 2, "2026-01-11", 4770000, 0, 21, factura:=9),
                     Linea(123, 3, "2026-01-12", 4720000, 21, 0, factura:=3), Linea(123, 4, "2026-01-12", 4300000, 21, 0, factura:=40))
        Assert.Equal("9", Result("getUltimaFactura", Usuario(), Arg("emp", 123), Arg("bDelIvaSoportado", False)))
        Assert.Equal("3", Result("getUltimaFactura", Usuario(), Arg("emp", 123), Arg("bDelIvaSoportado", True)))
    End Sub

    <Fact>
    Public Sub GetAsientos_FiltersByCompanyDateAndEntry()
        ' Dates go as yyyyMMdd. Only entry 1 passes: entry 2 lies in February, entry 3 beyond the
        ' entry range 1 to 2, and company 125 outside the company range.
        NuevasLineas(Linea(124, 1, "2026-01-10", 5720000, 12.5, 0, "Cobro"), Linea(124, 2, "2026-02-10", 5720000, 7, 0),
                     Linea(124, 3, "2026-01-20", 5720000, 8, 0), Linea(125, 1, "2026-01-10", 5720000, 9, 0))
        Dim lineas = [Call]("getAsientos", Usuario(), Arg("desdeEmp", 124), Arg("hastaEmp", 124), Arg("desdeFecha", "20260101"),
                            Arg("hastaFecha", "20260131"), Arg("desdeAsiento", 1), Arg("hastaAsiento", 2)).<getAsientosResult>.<CDiario>.ToList()
        Dim leida = Assert.Single(lineas)
        Assert.Equal("1 5720000 12.5 0", Texto(leida))
        ' A line read back is marked noChanges.
        Assert.Equal("Cobro 2026-01-10T00:00:00 noChanges", $"{leida.<Concepto>.Value} {leida.<fecha>.Value} {leida.<modificado>.Value}")
    End Sub

    <Fact>
    Public Sub UpdatePartida_InsertsModifiesAndDeletesReturningTheEntry()
        ' Inserting and modifying both answer 1, while deleting answers the entry number, 4.
        Assert.Equal("1", Result("UpdatePartida", Usuario(), New XElement(GetXmlNamespace() + "partidaDeAsiento", Linea(126, 4, "2026-01-10", 5720000, 10, 0).Elements())))
        ' The partida number is given by the service, so it is read back to address the same line.
        Dim partida = CInt(Lineas(126).Single().<partida>.Value)

        Dim cambiada = Linea(126, 4, "2026-01-10", 5720000, 15, 0, partida:=partida, estado:="modified")
        Assert.Equal("1", Result("UpdatePartida", Usuario(), New XElement(GetXmlNamespace() + "partidaDeAsiento", cambiada.Elements())))
        Assert.Equal("4 5720000 15 0", Texto(Lineas(126).Single()))

        Dim borrada = Linea(126, 4, "2026-01-10", 5720000, 15, 0, partida:=partida, estado:="delete")
        Assert.Equal("4", Result("UpdatePartida", Usuario(), New XElement(GetXmlNamespace() + "partidaDeAsiento", borrada.Elements())))
        Assert.Empty(Lineas(126))
    End Sub

    <Fact>
    Public Sub UpdatePartidas_SavesEveryLine()
        ' The answer is the count of lines saved, 3.
        Assert.Equal(3, NuevasLineas(Linea(127, 1, "2026-01-10", 5720000, 10, 0), Linea(127, 1, "2026-01-10", 7000000, 0, 10),
                                     Linea(127, 2, "2026-01-11", 6000000, 4, 0)))
        Assert.Equal({"1 5720000 10 0", "1 7000000 0 10", "2 6000000 4 0"}, Lineas(127).Select(AddressOf Texto))
    End Sub

    <Fact>
    Public Sub DeleteAsiento_DeletesTheEntryOfTheUsersCompany()
        NuevasLineas(Linea(128, 1, "2026-01-10", 5720000, 10, 0), Linea(128, 1, "2026-01-10", 7000000, 0, 10),
                     Linea(128, 2, "2026-01-11", 6000000, 4, 0), Linea(1, 1, "2026-01-11", 6000000, 4, 0))
        ' The company comes from the user, 128, not from an argument; the answer 2 matches the two
        ' lines of entry 1, and company 1's entry 1 stays.
        Assert.Equal("2", Result("DeleteAsiento", Usuario(128), Arg("numAsiento", 1)))
        Assert.Equal({"2 6000000 4 0"}, Lineas(128).Select(AddressOf Texto))
        Assert.NotEmpty(Lineas(1))
    End Sub

    ''' <summary>
    ''' Whole year 2026, amounts up to 1000000, any invoice to 999999 and % as wildcard, so that
    ''' only the subaccount range, concept and paging start vary.
    ''' </summary>
    Private Shared Function Mayor(desdeSubCta As Integer, hastaSubCta As Integer, Optional concepto As String = "", Optional desdePartida As Integer = 0) As XElement
        Return [Call]("getSelectMayor1", Usuario(), Arg("desdeFecha", "2026-01-01T00:00:00"), Arg("hastaFecha", "2026-12-31T00:00:00"),
                      Arg("desdeSubCta", desdeSubCta), Arg("hastaSubCta", hastaSubCta), Arg("desdeDEBE", 0), Arg("DesdeHABER", 0),
                      Arg("HastaDEBE", 1000000), Arg("HastaHABER", 1000000), Arg("desdeDcto", 0), Arg("hastaDcto", 0), Arg("desdeFra", 0),
                      Arg("hastaFra", 999999), Arg("sConcepto", concepto), Arg("sTitulo", ""), Arg("bASC", True), Arg("desdePartida", desdePartida),
                      Arg("ultReg", 0), Arg("regsHallados", 0), Arg("e1", ""), Arg("comodin", "%"))
    End Function

    <Fact>
    Public Sub GetSelectMayor1_ReturnsTheLedgerOfTheSubaccountsInOrder()
        NuevasSubcuentas(5720129, 5720130)
        NuevasLineas(Linea(129, 2, "2026-03-01", 5720130, 0, 5), Linea(129, 1, "2026-02-01", 5720129, 7, 0),
                     Linea(129, 3, "2026-01-01", 5720129, 0, 3), Linea(129, 4, "2026-01-01", 5720131, 1, 0))
        ' Lines come sorted by subaccount, then date: entry 3 (January) before entry 1 (February).
        ' No line of 5720131, a subaccount the test never creates, is listed.
        Dim pagina = Mayor(5720129, 5720131)
        Assert.Equal({"3 5720129 0 3", "1 5720129 7 0", "2 5720130 0 5"}, pagina.<getSelectMayor1Result>.<CDiario>.Select(AddressOf Texto))
        ' ultReg and regsHallados are both 3 when everything fits one page.
        Assert.Equal("3 3", pagina.<ultReg>.Value & " " & pagina.<regsHallados>.Value)
    End Sub

    <Fact>
    Public Sub GetSelectMayor1_Pages50LinesAndFiltersTheConcept()
        NuevasSubcuentas(5720132)
        ' Entries 1 to 60 with Debe equal to their number; entries 20, 40 and 60 carry the concept
        ' Pago ALQUILER.
        NuevasLineas(Enumerable.Range(1, 60).Select(Function(i) Linea(132, i, "2026-04-01", 5720132, i, 0, If(i Mod 20 = 0, "Pago ALQUILER", "Cobro"))).ToArray())
        Dim pagina = Mayor(5720132, 5720132)
        Assert.Equal(50, pagina.<getSelectMayor1Result>.<CDiario>.Count())
        ' One page holds 50 lines: ultReg is the last one given, regsHallados the 60 found.
        Assert.Equal("50 60", pagina.<ultReg>.Value & " " & pagina.<regsHallados>.Value)

        ' Passing 50 as desdePartida gives the following page, entries 51 to 60.
        pagina = Mayor(5720132, 5720132, desdePartida:=50)
        Assert.Equal(Enumerable.Range(51, 10).Select(Function(i) i.ToString()), pagina.<getSelectMayor1Result>.<CDiario>.<asiento>.Select(Function(a) a.Value))

        ' The concept is given in lowercase against ALQUILER, so the filter ignores case.
        pagina = Mayor(5720132, 5720132, "alquiler")
        Assert.Equal({"20", "40", "60"}, pagina.<getSelectMayor1Result>.<CDiario>.<asiento>.Select(Function(a) a.Value))
    End Sub

    ''' <summary>
    ''' A fixed-width journal line of 297 characters: the fields of Importe, with the changes given.
    ''' </summary>
    Private Shared Function LineaDiario(ParamArray cambios As (campo As Integer, valor As String)()) As String
        ' Copies Importe so the shared defaults are never changed by a call.
        Dim campos As New Dictionary(Of Integer, String)(Importe)
        For Each c In cambios
            campos(c.campo) = c.valor
        Next
        ' The 32 widths add up to 297; field i is padded to anchos(i), so index 0 (asiento) takes
        ' 6 characters and 1 (fecha) 8. Absent fields become blanks.
        Dim anchos = {6, 8, 12, 12, 16, 25, 16, 8, 16, 5, 5, 10, 3, 6, 1, 6, 1, 6, 16, 16, 16, 1, 1, 4, 5, 16, 1, 16, 16, 16, 1, 10}
        Return String.Concat(anchos.Select(Function(a, i) If(campos.ContainsKey(i), campos(i), "").PadRight(a)))
    End Function

    Private Shared Function Argumentos(emp As Integer, moneda As String, lineas As String()) As XElement()
        ' ultAsiento 10 makes the imported entries continue after 10.
        Return {Usuario(), <partidasFile><%= From l In lineas Select <string><%= l %></string> %></partidasFile>,
                Arg("ultAsiento", 10), Arg("moneda", moneda), Arg("numEmp", emp), Arg("sErr", "")}
    End Function

    Private Shared Function Importar(emp As Integer, moneda As String, ParamArray lineas As String()) As XElement
        Return [Call]("ImportarDiarios", Argumentos(emp, moneda, lineas))
    End Function

    ' Asiento, fecha, subcuenta, concepto, factura; Debe and Haber in pesetas (4, 6) and in euros (27, 28).
    Private Shared ReadOnly Importe As New Dictionary(Of Integer, String) From {
        {0, "1"}, {1, "20260115"}, {2, "5720000"}, {5, "Importado"}, {7, "12"}, {4, "16638.60"}, {6, "0.00"}, {27, "100.00"}, {28, "0.00"}}

    <Fact>
    Public Sub ImportarDiarios_ImportsEuroOrPesetaAmountsAfterTheLastEntry()
        Dim segunda = LineaDiario((0, "2"))
        Dim response = Importar(133, "Euros", LineaDiario(), segunda)
        Assert.Equal("2", response.<ImportarDiariosResult>.Value)
        Assert.Equal("", response.<sErr>.Value)
        ' Entries 1 and 2 become 11 and 12; with Euros the amounts come from fields 27 and 28,
        ' giving Debe 100.
        Assert.Equal({"11 5720000 100 0", "12 5720000 100 0"}, Lineas(133).Select(AddressOf Texto))
        Dim primera = Lineas(133)(0)
        Assert.Equal("Importado 12 2026-01-15T00:00:00", $"{primera.<Concepto>.Value} {primera.<factura>.Value} {primera.<fecha>.Value}")

        Assert.Equal("1", Importar(134, "Pesetas", LineaDiario()).<ImportarDiariosResult>.Value)
        ' With Pesetas fields 4 and 6 are read instead: 16638.60 is stored as 16638.6.
        Assert.Equal({"11 5720000 16638.6 0"}, Lineas(134).Select(AddressOf Texto))
    End Sub

    <Fact>
    Public Sub ImportarDiarios_RollsBackEveryLineOnABadOne()
        Dim response = Importar(135, "Euros", LineaDiario(), LineaDiario((0, "2"), (7, "1.5")))
        Assert.Equal("1", response.<ImportarDiariosResult>.Value)
        Assert.Equal("(C) eror en línea num=2", response.<sErr>.Value)
        Assert.Empty(Lineas(135))

        ' A field that is no number at all ends the import with a fault.
        Assert.Contains("FormatException", Fault("ImportarDiarios", Argumentos(135, "Euros", {LineaDiario(), LineaDiario((2, "57X0000"))})))
        ' After the fault no line of either is kept.
        Assert.Empty(Lineas(135))

        ' A line marked T is only checked; one with amounts, or not on 6690000 or 7690000, is rejected.
        response = Importar(135, "€", LineaDiario(), LineaDiario((0, "2"), (30, "T")))
        Assert.Equal("(E) eror en línea num=2", response.<sErr>.Value)
        Assert.Empty(Lineas(135))
    End Sub
End Class
