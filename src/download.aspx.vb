Imports Microsoft.VisualBasic
Imports System.Web
Imports System.IO

Partial Class download
    Inherits System.Web.UI.Page
    Dim file As String
    Dim origen As String = ""
    Dim bWindipoles As Boolean
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' comporobar si usuario y contraseña siguen activos
        Try
            Dim usuario As New CUsuario

            usuario.usuario = Request.Params("usuario")
            usuario.contrasenya = Request.Params("psw")
            If Not CUsuario.getPermisosContaCynebex(usuario) Then
                Throw New Exception("Usuario o contrasenya no válido.")
            End If

            origen = "Brinkster "
            brinkster(usuario)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
        End Try

    End Sub

    Sub brinkster(ByVal u As CUsuario)

        ' Acceso al fichero en server de brinkster
        Dim sFile As String = u.sRutaContaCynebex

        ' Build the object that will access the file.
        Dim fil As New FileInfo(sFile)

        ' Clear the response stream to remove any existing HTML headers.
        HttpContext.Current.Response.ClearContent()

        ' Clear response header information.
        HttpContext.Current.Response.ClearHeaders()

        Dim path() As String = Split(u.sRutaContaCynebex, "\")
        Dim filename As String = path(path.Length - 1)
        ' Add the file header and specify the file name.
        HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename=""" & filename & """")

        ' Add the file size into the response header information.
        HttpContext.Current.Response.AddHeader("Content-Length", fil.Length)

        If InStr(filename, ".pdf") Then
            HttpContext.Current.Response.ContentType = "application/octet-stream"
        Else
            If InStr(LCase(filename), ".zip") Then
                HttpContext.Current.Response.ContentType = "application/zip"
            Else
                ' Set the HTTP MIME type of the output stream.
                HttpContext.Current.Response.ContentType = "application/octet-stream" 'download
            End If
        End If

        ' Write the file directly to the HTTP content output stream.
        HttpContext.Current.Response.WriteFile(sFile)
        ' The file is the whole response: send it, drop the page's markup and end the request. Response.End
        ' would abort the thread, which on Mono now and then fails the next request that the thread serves.
        HttpContext.Current.Response.Flush()
        HttpContext.Current.Response.SuppressContent = True
        HttpContext.Current.ApplicationInstance.CompleteRequest()

    End Sub
End Class
