Imports <xmlns="http://www.tempuri.org/Service1.asmx">

Public Class DescargaTests

    ''' <summary>
    ''' The ledger file as it lies on the service's disk, this machine's.
    ''' </summary>
    Private Shared Function Fichero() As Byte()
        ' The service reports a path with backslashes; they become slashes to read the same file
        ' here.
        Return IO.File.ReadAllBytes(Result("GetRutaContaCynebex", Usuario()).Replace("\", "/"))
    End Function

    <Fact>
    Public Sub RepararBasedeDatos_CompactsTheLedgerAndKeepsItsData()
        NuevaEmpresa(151, 2026)
        NuevasSubcuentas(4300151)
        NuevasLineas(Linea(151, 1, "2026-01-01", 4300151, 5, 0), Linea(151, 2, "2026-01-01", 4300151, 6, 0))
        ' A deleted line leaves room that the compacting takes back.
        Dim borrada = Linea(151, 1, "2026-01-01", 4300151, 5, 0, partida:=CInt(Lineas(151)(0).<partida>.Value), estado:="delete")
        ' Deleting answers the entry number of the line, 1 here.
        Assert.Equal("1", Result("UpdatePartida", Usuario(), New XElement(GetXmlNamespace() + "partidaDeAsiento", borrada.Elements())))

        Dim response = [Call]("repararBasedeDatos", Usuario(), Arg("sErr", ""))
        Assert.Equal("true", response.<repararBasedeDatosResult>.Value)
        Assert.Equal("", response.<sErr>.Value)
        Assert.NotNull(Empresas(151))
        Assert.Single(Subcuentas(4300151, 4300151))
        ' Only entry 2 is left; the deleted line of entry 1 stays gone after compacting.
        Assert.Equal({"2 4300151 6 0"}, Lineas(151).Select(AddressOf Texto))
    End Sub

    <Fact>
    Public Sub DownloadContaCynebex_GivesTheLedgerIn16KiBChunks()
        Dim bytes As New List(Of Byte)
        Dim desdePos As Long = 0
        Dim len As Long
        ' Each call gives at most 16384 bytes from desdePos plus the next position and the total
        ' length; for a 40000-byte file the chunks would be 16384, 16384 and 7232.
        Do
            Dim chunk = [Call]("DownloadContaCynebex", Usuario(), Arg("desdePos", desdePos)).<DownloadContaCynebexResult>.Single()
            Dim b = Convert.FromBase64String(chunk.<b>.Value)
            Assert.Equal(Math.Min(16384, chunk.<len>.Value - desdePos), b.Length)
            bytes.AddRange(b)
            desdePos = chunk.<desdePos>.Value
            len = chunk.<len>.Value
        Loop While desdePos < len
        ' Makes sure the file took more than one chunk, so the loop ran more than once.
        Assert.True(len > 16384)
        Assert.Equal(Fichero(), bytes.ToArray())
    End Sub

    <Fact>
    Public Sub DownloadContaCynebex2_ReturnsTheLedgerFile()
        Assert.Equal(Fichero(), Convert.FromBase64String(Result("DownloadContaCynebex2", Usuario())))
    End Sub

    <Fact>
    Public Sub DownloadPage_AnswersWithTheLedgerFile()
        ' The credentials go in the query string; the right pair answers 200 with the file named
        ' ContaCynebex.mdb, a wrong password answers 500.
        Using response = Client.GetAsync(Site & "/download.aspx?usuario=demo&psw=demo").Result
            Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
            Assert.Equal("ContaCynebex.mdb", response.Content.Headers.ContentDisposition.FileName)
            Assert.Equal(Fichero(), response.Content.ReadAsByteArrayAsync().Result)
        End Using
        Using response = Client.GetAsync(Site & "/download.aspx?usuario=demo&psw=mala").Result
            Assert.Equal(Net.HttpStatusCode.InternalServerError, response.StatusCode)
        End Using
    End Sub
End Class
