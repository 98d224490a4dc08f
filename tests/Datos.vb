Imports <xmlns="http://www.tempuri.org/Service1.asmx">

''' <summary>
''' Data that the tests make through the service itself: companies, subaccounts, journal lines.
''' </summary>
Public Module Datos
    Public Function Empresa(num As Integer, anyo As Integer, Optional estado As String = "isNew", Optional nombre As String = "Empresa de prueba", Optional cerrado As Boolean = False) As XElement
        Return <emp><modificado><%= estado %></modificado><Empresa><%= num %></Empresa><Nombre><%= nombre %></Nombre>
                   <EjerCerrado><%= cerrado.ToString().ToLower() %></EjerCerrado><Domicilio>Calle Mayor 3</Domicilio><Poblacion>Alcoy</Poblacion>
                   <Moneda>Euros</Moneda><ValorEnPesetas>166.386</ValorEnPesetas><AnyEjercicio><%= anyo %></AnyEjercicio></emp>
    End Function

    Public Sub NuevaEmpresa(num As Integer, anyo As Integer, Optional cerrado As Boolean = False)
        Assert.Equal("true", Result("UpdateEmpresa", Usuario(), Empresa(num, anyo, cerrado:=cerrado)))
    End Sub

    ''' <summary>
    ''' The company's row from getEmpr, or Nothing.
    ''' </summary>
    Public Function Empresas(num As Integer) As XElement
        Return [Call]("getEmpr", Usuario()).<getEmprResult>.<CEmp>.FirstOrDefault(Function(e) e.<Empresa>.Value = num.ToString())
    End Function

    Public Function Subcuenta(num As Long, titulo As String, Optional estado As String = "isNew") As XElement
        Return <subcta><modificado><%= estado %></modificado><subcuenta><%= num %></subcuenta><titulo><%= titulo %></titulo>
                   <nif>B12345678</nif></subcta>
    End Function

    Public Sub NuevasSubcuentas(ParamArray nums As Long())
        For Each num In nums
            Assert.Equal("true", Result("UpdateSubcuenta", Usuario(), Subcuenta(num, "Subcuenta " & num)))
        Next
    End Sub

    Public Function Subcuentas(desde As Long, hasta As Long, Optional emp As Integer = 1) As IEnumerable(Of XElement)
        Return [Call]("getSubcuentas", Usuario(emp), Arg("subCtaDesde", desde), Arg("subCtaHasta", hasta)).<getSubcuentasResult>.<CSubcuentas>
    End Function

    ''' <summary>
    ''' A journal line; fecha is yyyy-MM-dd.
    ''' </summary>
    Public Function Linea(emp As Integer, asiento As Integer, fecha As String, subcuenta As Integer, debe As Double, haber As Double,
                          Optional concepto As String = "Concepto", Optional factura As Integer = 0,
                          Optional partida As Integer = 0, Optional estado As String = "isNew") As XElement
        Return <CDiario><partida><%= partida %></partida><emp><%= emp %></emp><asiento><%= asiento %></asiento>
                   <subcuenta><%= subcuenta %></subcuenta><Concepto><%= concepto %></Concepto><Debe><%= debe %></Debe><Haber><%= haber %></Haber>
                   <Documento>0</Documento><factura><%= factura %></factura><BaseIva>0</BaseIva><TipoIva>0</TipoIva><TipoRecEq>0</TipoRecEq>
                   <contrapartida></contrapartida><fecha><%= fecha %>T00:00:00</fecha><AsientoOriginal>0</AsientoOriginal>
                   <modificado><%= estado %></modificado></CDiario>
    End Function

    Public Function NuevasLineas(ParamArray lineas As XElement()) As Integer
        Return CInt(Result("UpdatePartidas", Usuario(), New XElement(GetXmlNamespace() + "partidas", lineas)))
    End Function

    ''' <summary>
    ''' Every line of the company, from getAsientos.
    ''' </summary>
    Public Function Lineas(emp As Integer) As List(Of XElement)
        Return [Call]("getAsientos", Usuario(), Arg("desdeEmp", emp), Arg("hastaEmp", emp), Arg("desdeFecha", "00000000"),
                      Arg("hastaFecha", "99999999"), Arg("desdeAsiento", 0), Arg("hastaAsiento", 999999)).<getAsientosResult>.<CDiario>.ToList()
    End Function

    ''' <summary>
    ''' A line as "asiento subcuenta debe haber" text, to compare whole entries at once.
    ''' </summary>
    Public Function Texto(linea As XElement) As String
        Return $"{linea.<asiento>.Value} {linea.<subcuenta>.Value} {linea.<Debe>.Value} {linea.<Haber>.Value}"
    End Function

    ''' <summary>
    ''' A file of the service's database folder, on this machine's disk.
    ''' </summary>
    Public Function Ruta(nombre As String) As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(Result("GetRutaContaCynebex", Usuario()).Replace("\", "/")), nombre)
    End Function

    ''' <summary>
    ''' How many handles the processes of this machine hold open on the file. The service closes
    ''' the connections that it opens, so between calls there are none.
    ''' </summary>
    Public Function Abiertos(fichero As String) As Integer
        Dim n = 0
        For Each proceso In IO.Directory.GetDirectories("/proc")
            Try
                n += IO.Directory.GetFiles(proceso & "/fd").Count(Function(fd) New IO.FileInfo(fd).LinkTarget = fichero)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
        Next
        Return n
    End Function
End Module
