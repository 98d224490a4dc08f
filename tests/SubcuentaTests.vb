Imports <xmlns="http://www.tempuri.org/Service1.asmx">

Public Class SubcuentaTests

    ''' <summary>
    ''' A fixed-width line of 161 characters: subcuenta, titulo, nif, domicilio, poblacion,
    ''' provincia, codPostal, two fields not imported, documento, Regularizar, ReperSoportado.
    ''' </summary>
    Private Shared Function LineaSubcuenta(ParamArray campos As String()) As String
        ' The widths add up to 161 (12+40+15+35+25+20+5+1+5+1+1+1), one width for each field in
        ' the order the summary gives.
        Dim anchos = {12, 40, 15, 35, 25, 20, 5, 1, 5, 1, 1, 1}
        ' PadRight never truncates, so a field longer than its width makes the line longer; fewer
        ' than twelve fields give a short line.
        Return String.Concat(campos.Select(Function(c, i) c.PadRight(anchos(i))))
    End Function

    Private Shared Function Importar(ParamArray lineas As String()) As XElement
        ' Each line goes as a <string> item of partidasFile; sErr is sent empty and comes back in
        ' the response carrying any error text, so callers read the whole response.
        Return [Call]("ImportarSubcuentas", Usuario(), <partidasFile><%= From l In lineas Select <string><%= l %></string> %></partidasFile>, Arg("sErr", ""))
    End Function

    <Fact>
    Public Sub UpdateSubcuenta_InsertsUpdatesAndDeletes()
        ' Insert, modify and delete run in this order on the same number, and each answers "true".
        Assert.Equal("true", Result("UpdateSubcuenta", Usuario(), Subcuenta(4300101, "Cliente A")))
        Assert.Equal("true", Result("UpdateSubcuenta", Usuario(), Subcuenta(4300101, "Cliente B", "modified")))
        Assert.Equal("Cliente B", Subcuentas(4300101, 4300101).Single().<titulo>.Value)
        Assert.Equal("true", Result("UpdateSubcuenta", Usuario(), Subcuenta(4300101, "Cliente B", "delete")))
        Assert.Empty(Subcuentas(4300101, 4300101))

        ' An update that finds no row inserts it.
        Assert.Equal("true", Result("UpdateSubcuenta", Usuario(), Subcuenta(4300102, "Cliente C", "modified")))
        Assert.Equal("Cliente C", Subcuentas(4300102, 4300102).Single().<titulo>.Value)

        ' Without changes nothing is written, and the ledger is left closed.
        Dim ledger = Ruta("ContaCynebex.mdb")
        Assert.Equal("false", Result("UpdateSubcuenta", Usuario(), Subcuenta(4300102, "Cliente C", "noChanges")))
        Assert.Equal(0, Abiertos(ledger))
    End Sub

    <Fact>
    Public Sub GetSubcuentas_TotalsTheYearAndTheOpenYearBefore()
        ' Company 112 holds the year 2026 and 111 the year before; the lines put 100 debit and 30
        ' credit in 2026, and 50 debit and 200 credit in 2025.
        NuevaEmpresa(111, 2025)
        NuevaEmpresa(112, 2026)
        NuevasSubcuentas(5720111, 5720112)
        NuevasLineas(Linea(112, 1, "2026-02-01", 5720111, 100, 0), Linea(112, 2, "2026-03-01", 5720111, 0, 30),
                     Linea(111, 1, "2025-02-01", 5720111, 50, 200))

        Dim s = Subcuentas(5720111, 5720112, 112).ToList()
        Assert.Equal({"5720111", "5720112"}, s.Select(Function(x) x.<subcuenta>.Value))
        Assert.Equal("100 30 50 200", $"{s(0).<Debe>.Value} {s(0).<Haber>.Value} {s(0).<Debeant>.Value} {s(0).<Haberant>.Value}")
        ' saldo is this year's balance: 100 - 30 = 70 on the debit side, written with two decimals
        ' and D.
        Assert.Equal("70.00 D", s(0).<saldo>.Value)
        ' saldoTotal adds in the year before: (100 + 50) - (30 + 200) = -80, shown as 80.00 on the
        ' credit side, H.
        Assert.Equal("80.00 H", s(0).<saldoTotal>.Value)
        ' A number with no lines still comes back, with zero totals.
        Assert.Equal("0 0", $"{s(1).<Debe>.Value} {s(1).<Haber>.Value}")

        ' A closed year before gives no totals of its own.
        Assert.Equal("true", Result("UpdateEmpresa", Usuario(), Empresa(111, 2025, "modified", cerrado:=True)))
        Dim cerrado = Subcuentas(5720111, 5720111, 112).Single()
        Assert.Equal("100 30 0 0", $"{cerrado.<Debe>.Value} {cerrado.<Haber>.Value} {cerrado.<Debeant>.Value} {cerrado.<Haberant>.Value}")
    End Sub

    <Fact>
    Public Sub GetNumsSubcuentas_ReturnsEveryNumberInOrder()
        ' The numbers are inserted highest first, so the order check below cannot pass just
        ' because of insertion order.
        NuevasSubcuentas(4000113, 1000113)
        Dim nums = [Call]("getNumsSubcuentas", Usuario()).<getNumsSubcuentasResult>.<int>.Select(Function(x) CLng(x.Value)).ToList()
        Assert.Contains(1000113L, nums)
        Assert.Contains(4000113L, nums)
        Assert.Equal(nums.OrderBy(Function(x) x), nums)
    End Sub

    <Fact>
    Public Sub GetNumsSubcuentas_OnAnEmptyTableIsAFault()
        ' The vacio user's connection points at Vacia.mdb, whose subcuenta table has no rows.
        Assert.Contains("La tabla subcuenta está vacía.", Fault("getNumsSubcuentas", Usuario(user:="vacio", psw:="vacio")))
    End Sub

    <Fact>
    Public Sub ImportarSubcuentas_ImportsEveryField()
        ' 4000114 already exists as "Antes", so the import overwrites an existing row as well as
        ' adding a new one.
        Result("UpdateSubcuenta", Usuario(), Subcuenta(4000114, "Antes"))
        Dim response = Importar(LineaSubcuenta("4000114", "Proveedor Uno", "B11111111", "Calle Uno 1", "Alcoy", "Alicante", "03801", "", "", "1", "S", "G"),
                                LineaSubcuenta("4000115", "Proveedor Dos", "B22222222", "Calle Dos 2", "Elche", "Alicante", "03201", "", "", "2", "N", "O"))
        Assert.Equal("2", response.<ImportarSubcuentasResult>.Value)
        Assert.Equal("", response.<sErr>.Value)

        Dim s = Subcuentas(4000114, 4000115).ToList()
        ' The two unimported fields are blank; ReperSoportado G is stored as R here, and O is
        ' stored as S on the second line.
        Assert.Equal("Proveedor Uno|B11111111|Calle Uno 1|Alcoy|Alicante|03801|1|S|R",
                     String.Join("|", From n In {"titulo", "nif", "domicilio", "poblacion", "provincia", "codPostal", "documento", "Regularizar", "ReperSoportado"}
                                      Select s(0).Element(GetXmlNamespace() + n).Value))
        Assert.Equal("Proveedor Dos S", s(1).<titulo>.Value & " " & s(1).<ReperSoportado>.Value)
    End Sub

    <Fact>
    Public Sub ImportarSubcuentas_SkipsALineOfTheWrongLengthAndRollsBackOnAnUnparsableNumber()
        Dim response = Importar(LineaSubcuenta("4000116", "Bien", "", "", "", "", "", "", "", "", "", ""), "4000117 corta")
        Assert.Equal("1", response.<ImportarSubcuentasResult>.Value)
        Assert.Equal("Err.longitud linea 2", response.<sErr>.Value)
        Assert.Single(Subcuentas(4000116, 4000117))

        response = Importar(LineaSubcuenta("4000118", "Bien", "", "", "", "", "", "", "", "", "", ""),
                            LineaSubcuenta("40X0119", "Mal", "", "", "", "", "", "", "", "", "", ""))
        Assert.Equal("1", response.<ImportarSubcuentasResult>.Value)
        Assert.StartsWith("error en línea 2 no se puede analizar subcuenta 40X0119", response.<sErr>.Value)
        Assert.Empty(Subcuentas(4000118, 4000119))
    End Sub
End Class
