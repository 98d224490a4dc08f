Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports System.Data.OleDb

Public Class CUsuario
    Public empresa As String
    Public ID As String
    Public usuario As String
    Public contrasenya As String

    Public empEjercicio As Integer
    Public config As String

    Public BaseDeDatosConta As String
    Public BaseDeDatosFra As String

    ''' <summary>
    ''' Reads the current request, so it only works while an HttpContext exists. Every connection
    ''' string below uses it to choose between a fixed local database file and a path built from the
    ''' server's own folders.
    ''' </summary>
    Public Shared ReadOnly Property IsLocal As Boolean
        Get
            Return System.Web.HttpContext.Current.Request.IsLocal
        End Get
    End Property

    ''' <summary>
    ''' Maps the web root and then steps up one level, so the users database is looked for in a
    ''' database folder beside the web root rather than inside it.
    ''' </summary>
    Public Shared ReadOnly Property sRutaFraContaUsers() As String
        Get
            Dim sPath As String = System.Web.HttpContext.Current.Server.MapPath("\")

            sPath = sPath & "\..\database\Solvavio"

            Return sPath & "\WebFraContaUsers.mdb"
        End Get
    End Property

    Public Shared ReadOnly Property sWebFraContaUsers() As String
        Get
            If IsLocal Then
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=H:\new\Solvavio\ContaCynebex\baseDeDatosENUSO\WebFraContaUsers.mdb"
            Else
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sRutaFraContaUsers
            End If
        End Get
    End Property

    ''' <summary>
    ''' The mappath argument is passed on to sRutaContaCynebex and is only used for non-local
    ''' requests.
    ''' </summary>
    Public ReadOnly Property sconncontajunfor(Optional ByVal mappath As String = "") As String
        Get
            If (IsLocal) Then
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='H:\new\Solvavio\ContaCynebex\baseDeDatosENUSO\ContaCynebex.mdb'"
            Else
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sRutaContaCynebex(mappath)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the accounting database path by taking the folder that holds the web root, or the
    ''' folder that holds mappath, and swapping its last part for a database folder.
    ''' </summary>
    Public ReadOnly Property sRutaContaCynebex(Optional ByVal mappath As String = "") As String
        Get
            Dim aPath() As String
            Dim sPath As String = System.Web.HttpContext.Current.Server.MapPath("/")
            ' Forward slashes are turned into backslashes before splitting, so both separators
            ' give the same parts.
            aPath = Split(Replace(sPath, "/", "\"), "\")

            ' A non-empty mappath takes the place of the mapped root entirely.
            If Len(mappath) <> 0 Then
                aPath = Split(mappath, "\")
            End If

            ' Worked example: "C:\site\www\" splits into C:, site, www and an empty last part.
            ' Dropping the last element and renaming the new last one gives C:\site\database.
            ' Without the trailing backslash, "C:\site\www" would become C:\database instead.
            ReDim Preserve aPath(aPath.Length - 2)
            aPath(aPath.Length - 1) = "database"

            Dim sRuta As String = Join(aPath, "\")
            ' BaseDeDatosConta is appended exactly as it is, with no separator added. It stays
            ' empty until getPermisosContaCynebex has filled it.
            Return sRuta & BaseDeDatosConta
        End Get
    End Property

    Public ReadOnly Property sconnFrajunfor(Optional ByVal mappath As String = "") As String
        Get
            If (IsLocal) Then
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='H:\new\Solvavio\ContaCynebex\baseDeDatosENUSO\FraCynebex.mdb'"
            Else
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sRutaFraCynebex(mappath)
            End If
        End Get
    End Property

    Public ReadOnly Property sRutaFraCynebex(Optional ByVal mappath As String = "") As String
        Get
            Dim aPath() As String
            Dim sPath As String = System.Web.HttpContext.Current.Server.MapPath("\")
            ' Uses the same steps as sRutaContaCynebex, except that no slash replacement is done
            ' here, and it ends with BaseDeDatosFra.
            aPath = Split(sPath, "\")

            If Len(mappath) <> 0 Then
                aPath = Split(mappath, "\")
            End If

            ReDim Preserve aPath(aPath.Length - 2)
            aPath(aPath.Length - 1) = "database"

            Dim sRutaContaCynebex As String = Join(aPath, "\")
            Return sRutaContaCynebex & BaseDeDatosFra
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the nested CUser. Any failure is raised again as a new exception whose message
    ''' is the full text of the original.
    ''' </summary>
    Friend Shared Function getPermisosContaCynebex(ByRef usuario As CUsuario) As Boolean
        Try
            Return CUser.getPermisosContaCynebex(usuario)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Writes usuario.config into the Users row that matches both user and psw. It returns the
    ''' number of rows affected, which is zero when no row matches.
    ''' </summary>
    Public Shared Function UpdateUserData(ByVal usuario As CUsuario) As Integer
        Dim CnxWebFraContaUsers As OleDbConnection = Nothing
        Dim nRowsAffected As Integer = 0

        Try
            'Establecemos la conexión con la bd de usuarios  de FraConta.
            CnxWebFraContaUsers = New OleDbConnection(CUser.sWebFraContaUsers())
            CnxWebFraContaUsers.Open()

            Dim SQLtext As String = "UPDATE Users SET Config=?  WHERE user=? AND psw=?;" 'actualizar el campo config en la tabla Users

            ' OleDb fills the ? markers by position and ignores the parameter names. The
            ' parameters must therefore be added in the order config, user, psw to match the SQL.
            Dim updateCMD As New OleDbCommand(SQLtext, CnxWebFraContaUsers)
            Dim MyUpdateParameters(2) As OleDbParameter

            MyUpdateParameters(0) = New OleDbParameter("@Config", OleDbType.LongVarWChar)
            MyUpdateParameters(0).Value = usuario.config
            MyUpdateParameters(1) = New OleDbParameter("@user", OleDbType.LongVarWChar)
            MyUpdateParameters(1).Value = usuario.usuario
            MyUpdateParameters(2) = New OleDbParameter("@psw", OleDbType.LongVarWChar)
            MyUpdateParameters(2).Value = usuario.contrasenya

            For i As Integer = 0 To MyUpdateParameters.Length - 1
                updateCMD.Parameters.Add(MyUpdateParameters(i))
            Next

            nRowsAffected = updateCMD.ExecuteNonQuery
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            ' Closing the connection in Finally releases it on both success and error.
            If CnxWebFraContaUsers IsNot Nothing Then CnxWebFraContaUsers.Close()
        End Try
        Return nRowsAffected
    End Function

    ''' <summary>
    ''' Loads the config value for the user whose name and password match. On every path it either
    ''' returns True or throws, and each error is wrapped again with its full text.
    ''' </summary>
    Public Shared Function GetUserData(ByRef usuario As CUsuario, ByVal sDummy As String) As Boolean
        Dim CnxWebFraContaUsers As OleDbConnection = Nothing
        Dim bResult As Boolean = False

        Try
            'Establecemos la conexión con la bd de usuarios  de FraConta.
            CnxWebFraContaUsers = New OleDbConnection(CUser.sWebFraContaUsers())
            CnxWebFraContaUsers.Open()

            Dim SQLtext As String = "SELECT * FROM Users  WHERE user = ? AND psw = ? ;"

            Dim selectCMD As New OleDbCommand(SQLtext, CnxWebFraContaUsers)
            Dim adp As New OleDbDataAdapter
            Dim MySelectParameters(1) As OleDbParameter

            MySelectParameters(0) = New OleDbParameter("@user", OleDbType.LongVarWChar)
            MySelectParameters(0).Value = usuario.usuario
            MySelectParameters(1) = New OleDbParameter("@psw", OleDbType.LongVarWChar)
            MySelectParameters(1).Value = usuario.contrasenya

            For i As Integer = 0 To MySelectParameters.Length - 1
                selectCMD.Parameters.Add(MySelectParameters(i))
            Next

            adp.SelectCommand = selectCMD
            Dim ds As New DataSet

            Try
                ' The inner catch adds the SQL text to the message before the outer catch wraps it
                ' again.
                adp.Fill(ds, "Users")
            Catch ex As Exception
                Throw New Exception(selectCMD.CommandText & vbCrLf & SQLtext & vbCrLf & ex.ToString)
            End Try

            If ds.Tables.Count = 0 Then
                Throw New Exception("Tabla de usuarios vacía.")
            End If

            ' A wrong name or password ends here as an exception, not as a False result.
            If ds.Tables(0).Rows.Count = 0 Then
                Throw New Exception("Los datos del usuario no obtuvieron ninguna fila." & vbCrLf & SQLtext & vbCrLf & selectCMD.CommandText)
            End If

            ' Only the first row is read when several rows match. A DBNull config becomes an empty
            ' string.
            usuario.config = CUser.o(ds.Tables(0).Rows(0)("config"))

            Try
                ' A failure while disposing the adapter is swallowed so that it cannot hide the
                ' config that was already loaded.
                adp.Dispose()
            Catch ex As Exception
            End Try

            bResult = True
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            If CnxWebFraContaUsers IsNot Nothing Then CnxWebFraContaUsers.Close()
        End Try
        Return bResult
    End Function

    Partial Private Class CUser
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Turns DBNull into an empty string. Any other value is returned through Visual Basic's
        ''' implicit conversion to String.
        ''' </summary>
        Public Shared Function o(ByVal value As Object) As String
            Try
                If value Is DBNull.Value Then
                    Return ""
                End If
            Catch ex As Exception
                Throw New Exception(ex.ToString)
            End Try
            Return value
        End Function

        ''' <summary>
        ''' Copies the credentials into a CUsuarioService and lets getDerechos fill it. It returns
        ''' False straight away when getDerechos reports failure, and otherwise decides from the
        ''' rights string.
        ''' </summary>
        Friend Shared Function getPermisosContaCynebex(ByRef usuario As CUsuario) As Boolean
            Dim user As CUsuarioService

            Try
                user = New CUsuarioService
                user.usuario = usuario.usuario
                user.contrasenya = usuario.contrasenya
                If Not getDerechos(user) Then
                    Return False
                End If


                ' asigno las bases de datos
                usuario.BaseDeDatosConta = user.basedeDatosConta
                usuario.BaseDeDatosFra = user.basedeDatosFra


                Dim sDerechos As String = user.derecho
                'Extraemos los derechos para la aplicación	ContaCynebex.
                Dim aDerechos() As String = Split(sDerechos, "/")
                For i As Integer = 0 To aDerechos.Length - 1
                    Dim aDerecho() As String = Split(aDerechos(i), "=")
                    If LCase(aDerecho(0)) = "contajunfor" Then
                        If aDerecho(1) = "*" Then
                            Return True
                        End If
                    End If
                Next

            Catch ex As Exception
                Throw ex
            End Try

            Return False
        End Function

        Private derechos1 As String
        Public Property derecho() As String
            Get
                Return derechos1
            End Get
            Set(ByVal value As String)
                ' PropertyChanged is raised only when the value really changes.
                If value <> derechos1 Then
                    derechos1 = value
                    OnPropertyChanged("derecho")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same as the outer sRutaFraContaUsers, except that the root is mapped from "/".
        ''' </summary>
        Public Shared ReadOnly Property sRutaFraContaUsers() As String
            Get
                Dim sPath As String = System.Web.HttpContext.Current.Server.MapPath("/")

                sPath = sPath & "\..\database\Solvavio"

                Return sPath & "\WebFraContaUsers.mdb"
            End Get
        End Property

        Public Shared ReadOnly Property sWebFraContaUsers() As String
            Get
                If IsLocal Then
                    Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=H:\new\Solvavio\ContaCynebex\baseDeDatosENUSO\WebFraContaUsers.mdb"
                Else
                    Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sRutaFraContaUsers
                End If
            End Get
        End Property

        Protected Overridable Sub OnPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
        End Sub

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    End Class
End Class
