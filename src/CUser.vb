Imports System.Data.OleDb

Partial Public Class CUsuario

    Partial Private Class CUser

        ''' <summary>
        ''' Reads the row of Users for user.usuario and user.contrasenya. No row gives False;
        ''' otherwise derecho, basedeDatosConta and basedeDatosFra are taken from it.
        ''' </summary>
        Friend Shared Function getDerechos(ByVal user As CUsuarioService) As Boolean
            ' Declared outside the Try so that the Finally block can close it whatever fails; if
            ' the constructor throws, it stays Nothing and Close is skipped.
            Dim CnxWebFraContaUsers As OleDbConnection = Nothing
            Dim bResult As Boolean = False

            Try
                'Establecemos la conexión con la bd de usuarios  de FraConta.
                CnxWebFraContaUsers = New OleDbConnection(CUser.sWebFraContaUsers())
                CnxWebFraContaUsers.Open()

                ' The two ? placeholders bind by position, so the parameters must be added user
                ' first, then psw.
                Dim SQLtext As String = "SELECT * FROM Users  WHERE user = ? AND psw = ? ;"

                Dim selectCMD As New OleDbCommand(SQLtext, CnxWebFraContaUsers)
                Dim adp As New OleDbDataAdapter
                Dim MySelectParameters(1) As OleDbParameter

                MySelectParameters(0) = New OleDbParameter("@user", OleDbType.LongVarWChar)
                MySelectParameters(0).Value = user.usuario
                MySelectParameters(1) = New OleDbParameter("@psw", OleDbType.LongVarWChar)
                MySelectParameters(1).Value = user.contrasenya

                For i As Integer = 0 To MySelectParameters.Length - 1
                    selectCMD.Parameters.Add(MySelectParameters(i))
                Next

                adp.SelectCommand = selectCMD
                Dim ds As New DataSet
                adp.Fill(ds, "Users")
                adp.Dispose()

                ' Only the first row is read; further rows with the same user and password are
                ' ignored.
                If ds.Tables(0).Rows.Count <> 0 Then
                    Dim row As DataRow = ds.Tables(0).Rows(0)
                    user.derecho = o(row("Derechos"))
                    user.basedeDatosConta = o(row("BaseDeDatosConta"))
                    user.basedeDatosFra = o(row("BaseDeDatosFra"))
                    bResult = True
                End If
            Catch ex As Exception
                ' Every failure, from opening the connection to a missing column, reaches the
                ' caller as a new Exception whose message is the whole text of the original.
                Throw New Exception(ex.ToString)
            Finally
                If CnxWebFraContaUsers IsNot Nothing Then CnxWebFraContaUsers.Close()
            End Try
            ' False when no row matched; the user's derecho and database fields are then left as
            ' they were.
            Return bResult
        End Function

    End Class

End Class
