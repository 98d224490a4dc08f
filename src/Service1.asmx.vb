Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.Web.HttpContext
Imports System.Web.Hosting
Imports System.Web

''' <summary>
''' Descripción breve de Service1
''' </summary>
<WebService(Namespace:="http://www.tempuri.org/Service1.asmx")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class Service1
  Inherits System.Web.Services.WebService
  ''' <summary>
  ''' Created once per service instance, which ASP.NET builds for each request, and not read by any
  ''' method shown here.
  ''' </summary>
  Private UserSrv As New CUsuarioService

  ''' <summary>
  ''' Shared, so it needs no request instance; it asks the hosting environment to map the relative
  ''' virtual path "." to a physical directory.
  ''' </summary>
  Public Shared ReadOnly Property rutaAService1() As String
        Get
            Return HostingEnvironment.MapPath(".")
        End Get
  End Property

  ''' <summary>
  ''' Unlike every other web method here, it calls no getPermisosContaCynebex check; the Boolean
  ''' from CUsuario.GetUserData is the result. Because usuario is ByRef, ASMX sends the object back
  ''' in the SOAP response, so values GetUserData sets on it reach the client. sDummy is passed
  ''' through unchanged.
  ''' </summary>
  <WebMethod()> _
 Public Function getDatosUsuario(ByRef usuario As CUsuario,sDummy as string) As Boolean
    Dim bAutentificacion As Boolean = False
    Try
      bAutentificacion = CUsuario.GetUserData(usuario,sDummy)
    Catch ex As Exception
      ' Wrapping ex.ToString in a plain Exception puts the inner type, message and stack trace
      ' into the text of the SOAP fault; the caller sees only a generic Exception, never the
      ' original type. The other methods follow the same pattern.
      Throw New Exception(ex.ToString)
    End Try
    Return bAutentificacion
  End Function

    ''' <summary>
    ''' Returns the companies from cemp.getEmp for a user who passes the permission check; an empty
    ''' array is returned only if getEmp itself returns one.
    ''' </summary>
    <WebMethod()> _
   Public Function getEmpr(ByVal usuario As CUsuario) As CEmp()
    Dim emp As CEmp() = {}
    Try
            ' Empties the ContaCynebexWebService folder under the system temp path before anything
            ' else, so it runs on every call, even one whose permission check then fails.
            Try
                Dim tempFiles() As String = Directory.GetFiles(Path.Combine(Path.GetTempPath, "ContaCynebexWebService"))
                For Each deleteFile As String In tempFiles
                    ' Each delete has its own Try, so a locked or vanished file is skipped and the
                    ' remaining files are still tried.
                    Try : File.Delete(deleteFile) : Catch ex As Exception : End Try
                Next
            Catch ex As Exception : End Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            emp= cemp.getEmp(usuario,"")
        Catch ex As Exception
        Throw New Exception(ex.ToString)
    End Try
    Return emp
  End Function

    ''' <summary>
    ''' The fiscal-year argument is not a parameter: it is read from usuario.empEjercicio on the
    ''' object the client sent.
    ''' </summary>
    <WebMethod()> _
   Public Function getSubcuentas(usuario As CUsuario, subCtaDesde As Integer, subCtaHasta As Integer) As BindingList(Of CSubcuentas)
        Dim l As New BindingList(Of CSubcuentas)
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            l = CSubcuentas.getSubcuentas(usuario, subCtaDesde, subCtaHasta, usuario.empEjercicio)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return l
  End Function

  <WebMethod()> _
   Public Function getUltimoAsiento(usuario As CUsuario,emp As Integer) As Integer
    Dim ult As Integer = 0
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            ult = CDiario.getUltAsiento(usuario,emp)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return ult
  End Function

  ''' <summary>
  ''' bDelIvaSoportado is handed through unchanged to CDiario.getUltimaFactura, which decides which
  ''' invoice series is meant.
  ''' </summary>
  <WebMethod()> _
Public Function getUltimaFactura(usuario As CUsuario, emp As Integer, bDelIvaSoportado As Boolean) As Integer
        Dim ult As Integer = 0
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            ult = CDiario.getUltimaFactura(usuario, emp, bDelIvaSoportado)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return ult
  End Function

    <WebMethod()> _
   Public Function getAsientos(usuario As CUsuario, desdeEmp As Integer, hastaEmp As Integer, desdeFecha As String, hastaFecha As String, desdeAsiento As Integer, hastaAsiento As Integer) As BindingList(Of CDiario)
        Dim partidas As BindingList(Of CDiario)
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            partidas = CDiario.getAsientos(usuario, desdeEmp, hastaEmp, desdeFecha, hastaFecha, desdeAsiento, hastaAsiento)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    Return partidas
    End Function

''' <summary>
''' ultReg, regsHallados and e1 are ByRef, so whatever CDiario.getSelectMayor1 assigns to them is
''' serialized back to the client next to the returned list.
''' </summary>
<WebMethod()> _
   Public Function getSelectMayor1(usuario As CUsuario, desdeFecha As Date, hastaFecha As Date, desdeSubCta As Integer, hastaSubCta As Integer, desdeDEBE As Double, DesdeHABER As Double, HastaDEBE As Double, HastaHABER As Double, desdeDcto As Integer, hastaDcto As Integer, desdeFra As Integer, hastaFra As Integer, sConcepto As String, sTitulo As String, bASC As Boolean, desdePartida As Integer, ByRef ultReg As Integer, ByRef regsHallados As Integer, ByRef e1 As String, comodin As String) As BindingList(Of CDiario)
        Dim partidas As BindingList(Of CDiario)
        Try
        If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            partidas=CDiario.getSelectMayor1(usuario,desdeFecha,hastaFecha,desdeSubCta,hastaSubCta,desdeDEBE,DesdeHABER,HastaDEBE,HastaHABER,desdeDcto,hastaDcto,desdeFra,hastaFra,sConcepto,sTitulo,bASC,desdePartida,ultReg,regsHallados,e1,comodin)
         Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return partidas
    End Function

    <WebMethod()> _
Public Function getNumsSubcuentas(usuario As CUsuario) As Integer()
        Dim l() As Integer = {}
    Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            l = CSubcuentas.getNumSubcuentas(usuario)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
    Return l
  End Function

    ''' <summary>
    ''' Returns sRutaContaCynebex from the usuario object as it stands after the permission check,
    ''' or throws when the check fails.
    ''' </summary>
    <WebMethod()> _
Public Function GetRutaContaCynebex(usuario As CUsuario) As String
        Dim ret As String = ""

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            ret = usuario.sRutaContaCynebex
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return ret
    End Function

  ''' <summary>
  ''' Result of one download step; its public fields are what XML serialization puts on the wire. b
  ''' holds the bytes read, desdePos the offset the next call should send, and len the full file
  ''' size.
  ''' </summary>
  public Class CDwnLoad
    Public b() As Byte
    Public desdePos As Long
    Public len As Long
  End Class

  ''' <summary>
  ''' Chunked download: the client calls repeatedly, passing back the returned desdePos each time.
  ''' For a 40000-byte file the calls start at 0, 16384 and 32768 and return 16384, 16384 and 7232
  ''' bytes; a fourth call at 40000 gets an empty b and desdePos still 40000.
  ''' </summary>
  <WebMethod()> _
  Public Function DownloadContaCynebex(usuario As CUsuario, desdePos As Long) As CDwnLoad
    Dim cDwn As New CDwnLoad
    Dim ret() As Byte = {}

    Dim chunkSize As Integer = (16 * 1024)
    Dim sourceStream As FileStream = Nothing

    Try
      If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")

            ' The file path is everything after the last "=" in sconncontajunfor; a string with no
            ' "=" is taken whole, and a path containing "=" keeps only its last piece.
            Dim stmp() As String = Split(usuario.sconncontajunfor, "=")
            Dim ContaCynebexPath As String = stmp(stmp.Length - 1)
      sourceStream = New FileStream(ContaCynebexPath, FileMode.Open, FileAccess.Read)
      ' len is set before any read, so every reply, empty or not, tells the client the total size.
      cDwn.len=sourceStream.Length 

      Dim br As BinaryReader

      ' Move to the specified position in the stream
      sourceStream.Seek(desdePos, SeekOrigin.Begin)
      br = New BinaryReader(sourceStream)
      ' A desdePos at or past the end gives zero or a negative size, so nothing is read and ret
      ' stays empty.
      Dim bytesSize As Long = sourceStream.Length - desdePos
      If (bytesSize > chunkSize) Then
        bytesSize = chunkSize
      End If
      If bytesSize > 0 Then
        ReDim ret(bytesSize - 1)
        ' Read the bytes.
        br.Read(ret, 0, ret.Length)
      End If
      br.Close()
      sourceStream.Close()

      ' The next offset is advanced by ret.Length, the requested size, not by a count returned
      ' from Read.
      cDwn.desdePos=desdePos+ret.Length
      cDwn.b=ret

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            ' Closes the stream when an exception skips the Close calls above; a stream already
            ' closed there is closed again, which FileStream allows.
            If sourceStream IsNot Nothing Then sourceStream.Close()
        End Try

    Return cDwn
  End Function

  ''' <summary>
  ''' Single-shot alternative to DownloadContaCynebex: the path comes from sconncontajunfor the same
  ''' way, and the whole file is read into memory and returned in one response.
  ''' </summary>
  <WebMethod()> _
  Public Function DownloadContaCynebex2(usuario As CUsuario) As Byte()
    Dim ret() As Byte = {}


        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            Dim stmp() As String = Split(usuario.sconncontajunfor, "=")
      Dim ContaCynebexPath As String = stmp(stmp.Length - 1)

      ' The ContentType for Binary Content is "APPLICATION/OCTET-STREAM"
      Current.Response.ContentType = "APPLICATION/OCTET-STREAM"
      ' The header carries the full path taken from the connection string, not just a file name.
      Dim disHeader As String = "Attachment; Filename=""" + ContaCynebexPath + """"
      Current.Response.AppendHeader("Content-Disposition", disHeader)
      Dim fi As New FileInfo(ContaCynebexPath)
      ' The file is the result, which the SOAP response carries base64-encoded
      ret = File.ReadAllBytes(fi.FullName)

        Catch ex As Exception
            ' Rethrows the same object rather than wrapping its text, unlike the other methods.
            Throw ex
        End Try

    Return ret
  End Function

    ''' <summary>
    ''' The two Nothing arguments are passed straight through to UpdateSubcuenta; what it does with
    ''' them lives in that class.
    ''' </summary>
    <WebMethod()> _
Public Function UpdateSubcuenta(usuario As CUsuario, subcta As CSubcuentas) As Boolean
        Dim bRes As Boolean = False

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            bRes = subcta.UpdateSubcuenta(usuario, Nothing, Nothing)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
    Return bRes
  End Function

    <WebMethod()> _
Public Function UpdateDatosUsuario(usuario As CUsuario) As Integer
        Dim bRes As Integer = 0

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            bRes = CUsuario.UpdateUserData(usuario)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
    Return bRes
  End Function

    <WebMethod()> _
 Public Function UpdateEmpresa(usuario As CUsuario, emp As cemp) As Boolean
    Dim bret As Boolean=false
    Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            bret = emp.UpdateEmpresa(usuario)
        Catch ex As Exception
      Throw New Exception(ex.ToString)
    End Try
    Return bret
  End Function

    <WebMethod()> _
Public Function UpdatePartida(usuario As CUsuario, partidaDeAsiento As CDiario) As Integer
        Dim bRes As Integer = 0

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            bRes = partidaDeAsiento.UpdateAsiento(usuario, Nothing, Nothing)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
    Return bRes
  End Function

    ''' <summary>
    ''' Returns the sum of the counts from UpdateAsiento. If one item throws, the calls for earlier
    ''' items have already run and no sum is returned; a Nothing list fails in the For Each and
    ''' surfaces through the same wrapped exception.
    ''' </summary>
    <WebMethod()> _
Public Function UpdatePartidas(usuario As CUsuario, partidas As BindingList(Of CDiario)) As Integer
        Dim bRes As Integer = 0

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            For Each d As CDiario In partidas
                bRes += d.UpdateAsiento(usuario, Nothing, Nothing)
            Next
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return bRes
  End Function

    ''' <summary>
    ''' The fiscal year comes from usuario.empEjercicio; only the entry number comes from the
    ''' caller.
    ''' </summary>
    <WebMethod()> _
Public Function DeleteAsiento(usuario As CUsuario, numAsiento As Integer) As Integer
        Dim bRes As Integer = 0

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            bRes = CDiario.DeleteAsiento(usuario, usuario.empEjercicio, numAsiento)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
    Return bRes
  End Function

    ''' <summary>
    ''' sErr is ByRef, so text set by importarDiarios travels back to the client even when the call
    ''' returns normally.
    ''' </summary>
    <WebMethod()> _
   Public Function ImportarDiarios(usuario As CUsuario, partidasFile() As String, ultAsiento As Integer, moneda As String, numEmp As Integer, ByRef sErr As String) As Integer
        Dim bRes As Integer = 0

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            bRes = CDiario.importarDiarios(usuario, partidasFile, ultAsiento, moneda, numEmp, sErr)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
    Return bRes
  End Function

    <WebMethod()> _
Public Function ImportarSubcuentas(usuario As CUsuario, partidasFile() As String, ByRef sErr As String) As Integer
        Dim bRes As Integer = 0

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            bRes = CSubcuentas.ImportarSubcuentas(usuario, partidasFile, sErr)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
    Return bRes
  End Function

    ''' <summary>
    ''' CInt converts whatever renumeracionAsientos returns into the Integer this web method
    ''' declares.
    ''' </summary>
    <WebMethod()> _
Public Function RenumerarAsientos(usuario As CUsuario, numEmp As Integer, anyo As Integer, ByRef sErr As String) As Integer
        Dim bRes As Integer = 0

        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            bRes = CInt(CDiario.renumeracionAsientos(usuario, numEmp, anyo, sErr))
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return bRes
  End Function

    ''' <summary>
    ''' The only return sits inside the Try; a failure lands in the Catch, which always throws, so
    ''' no path reaches End Function without a value.
    ''' </summary>
    <WebMethod()> _
Public Function BorrarUnEjercicio(usuario As CUsuario, numEmp As Integer, ByRef sErr As String) As Boolean
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            Return CDiario.BorrarUnEjercicio(usuario, numEmp, sErr)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try

    End Function

    <WebMethod()> _
Public Function renumeraFacturas(usuario As CUsuario, bEmitidas As Boolean, numEmp As Integer, desdeFra As Integer, anyo As Integer, ByRef sErr As String) As Boolean
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            Return CDiario.renumeracionFras(usuario, bEmitidas, numEmp, desdeFra, anyo, sErr)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
  End Function

    ''' <summary>
    ''' fchApertura and fchCierre are handed on to AsientosRegularizacionYCierre in that order,
    ''' which differs from their order in this method's own parameter list.
    ''' </summary>
    <WebMethod()> _
Public Function asientosRegularizacionYCierre(usuario As CUsuario, numEmp As Integer, numEmpApertura As Integer, fchCierre As Date, fchApertura As Date, ByRef sErr As String) As Boolean
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            Return CDiario.AsientosRegularizacionYCierre(usuario, numEmp, numEmpApertura, fchApertura, fchCierre, sErr)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
  End Function

    <WebMethod()> _
Public Function cancelacionCierre(usuario As CUsuario, numEmp As Integer, numEmpApertura As Integer, ByRef sErr As String) As Boolean
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            Return CDiario.CancelarCierre(usuario, numEmp, numEmpApertura, sErr)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
  End Function

    <WebMethod()> _
Public Function repararBasedeDatos(usuario As CUsuario, ByRef sErr As String) As Boolean
        Try
            If Not CUsuario.getPermisosContaCynebex(usuario) Then Throw New Exception("Usuario o contrasenya no válido.")
            Return CDiario.repairDatabase(usuario, sErr)
    Catch ex As Exception
            Throw New Exception(ex.ToString)
    End Try
  End Function

    ''' <summary>
    ''' A failed permission check returns an empty string instead of throwing, unlike every other
    ''' guarded method; only an exception inside the check reaches the Catch. usuario is ByRef, so
    ''' the object also goes back to the caller.
    ''' </summary>
    <WebMethod()> _
Public Function getConnContaCynebex(ByRef usuario As CUsuario) As String
        Try
            If CUsuario.getPermisosContaCynebex(usuario) Then
                Return usuario.sconncontajunfor
            End If
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return ""
    End Function


End Class
