' Maps rows of the Empresas table to CEmp objects and writes single-object changes back through
' OleDb. getEmp reads every row, builds one CEmp per row, and returns them as an array while also
' refilling the shared BLemp binding list. Each CEmp raises PropertyChanged from its setters, so
' bound controls see edits. UpdateEmpresa looks at the modificado state and runs an UPDATE, INSERT
' or DELETE. If an UPDATE matches no row, it falls back to an INSERT. Text values are cut to 50
' characters on assignment, and database nulls are read as empty strings through o.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Public Class CEmp
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Pending-change state read by UpdateEmpresa: modified, isNew and delete each select a
    ''' statement, while noChanges and dontCreateNew make it run nothing and return False.
    ''' </summary>
    Public Enum empMod
        noChanges
        modified
        isNew
        delete
        dontCreateNew
    End Enum
    ''' <summary>
    ''' One list shared by every instance; getEmp clears and refills it, so it and the returned
    ''' array hold the same objects.
    ''' </summary>
    Public Shared BLemp As New BindingList(Of CEmp)
    Public ocEmp(-1) As CEmp

    ''' <summary>
    ''' Saves this object according to modificado and returns True only when the statement touched
    ''' exactly one row. Any error is rethrown as a plain Exception whose message is the full text
    ''' of the original.
    ''' </summary>
    Public Function UpdateEmpresa(ByVal u As CUsuario) As Boolean
        Dim conn As OleDbConnection = Nothing
        Dim res As Boolean = False

        Try

            ' An empty string is passed here, while getEmp passes its mappath argument through to
            ' the same connection-string builder.
            conn = New Data.OleDb.OleDbConnection(u.sconncontajunfor(""))
            conn.Open()

            ' The loop runs at most twice: once for the UPDATE, and again after a zero-row UPDATE
            ' has switched the state to isNew, which makes the test fail and leave the loop.
            Do
                If modificado = empMod.modified Then
                    Dim strSQL As String
                    ' OleDb binds "?" placeholders by position, not by name, so the parameters
                    ' must be added in exactly this column order, with the key last for the WHERE
                    ' clause.
                    strSQL = "UPDATE [Empresas] SET Nombre=?,EjerCerrado=?,CIF=?,Domicilio=?,Poblacion=?,Provincia=?,CodPostal=?," & _
                        "Telefono=?,Fax=?,Moneda=?,ValorEnPesetas=?,AnyEjercicio=? " & _
                        " WHERE Empresa=?"
                    Dim cmd As New OleDbCommand(strSQL)
                    ' Dim colParam(12) gives indices 0 to 12, which is thirteen parameters for
                    ' twelve SET columns plus the key.
                    Dim colParam(12) As OleDbParameter

                    colParam(0) = New OleDbParameter("@Nombre", OleDb.OleDbType.LongVarWChar)
                    ' o turns a DBNull into an empty string; for these String properties it
                    ' returns the text as stored, which the setters have already cut to 50
                    ' characters.
                    colParam(0).Value = o(Nombre)

                    colParam(1) = New OleDbParameter("@EjerCerrado", OleDb.OleDbType.Boolean)
                    colParam(1).Value = Me.EjerCerrado

                    colParam(2) = New OleDbParameter("@CIF", OleDb.OleDbType.LongVarWChar)
                    colParam(2).Value = o(CIF)

                    colParam(3) = New OleDbParameter("@Domicilio", OleDb.OleDbType.LongVarWChar)
                    colParam(3).Value = o(Domicilio)

                    colParam(4) = New OleDbParameter("@Poblacion", OleDb.OleDbType.LongVarWChar)
                    colParam(4).Value = o(Poblacion)

                    colParam(5) = New OleDbParameter("@Provincia", OleDb.OleDbType.LongVarWChar)
                    colParam(5).Value = o(Provincia)

                    colParam(6) = New OleDbParameter("@CodPostal", OleDb.OleDbType.LongVarWChar)
                    colParam(6).Value = o(CodPostal)

                    colParam(7) = New OleDbParameter("@Telefono", OleDb.OleDbType.LongVarWChar)
                    colParam(7).Value = o(Telefono)

                    colParam(8) = New OleDbParameter("@Fax", OleDb.OleDbType.LongVarWChar)
                    colParam(8).Value = o(Fax)

                    colParam(9) = New OleDbParameter("@Moneda", OleDb.OleDbType.LongVarWChar)
                    colParam(9).Value = o(Moneda)

                    colParam(10) = New OleDbParameter("@ValorEnPesetas", OleDb.OleDbType.Double)
                    colParam(10).Value = Me.ValorEnPesetas

                    colParam(11) = New OleDbParameter("@AnyEjercicio", OleDb.OleDbType.Integer)
                    colParam(11).Value = Me.AnyEjercicio

                    ' Empresa is the row key, so changing it before saving aims the UPDATE at a
                    ' different row.
                    colParam(12) = New OleDbParameter("@Empresa", OleDb.OleDbType.Integer)
                    colParam(12).Value = Me.Empresa

                    Dim i As Integer
                    For i = 0 To colParam.Length - 1
                        cmd.Parameters.Add(colParam(i))
                    Next
                    cmd.Connection = conn
                    cmd.ExecuteNonQuery()
                    Dim intFilas As Integer = cmd.ExecuteNonQuery()

                    ' A zero count means no row has this Empresa value, so the object is treated
                    ' as new.
                    If intFilas = 0 Then
                        ' Si no se ha guardado el registro vamos a probar con uno nuevo.
                        Me.modificado = empMod.isNew
                    Else
                        conn.Close()

                        ' Any count other than 1, for example 2 when the key is duplicated, still
                        ' returns False even though those rows were changed.
                        If intFilas = 1 Then
                            res = True
                        End If

                        ' Returning from inside Try still runs Finally, where closing the already
                        ' closed connection has no effect.
                        Return res
                    End If
                Else
                    Exit Do
                End If

            Loop

            ' Reached either because the caller set isNew or through the zero-row UPDATE fallback
            ' above.
            If modificado = empMod.isNew Then
                Dim strSQL As String
                strSQL = "INSERT INTO [Empresas] " & _
                        " (Empresa,Nombre,EjerCerrado,CIF,Domicilio,Poblacion,Provincia,CodPostal,Telefono,Fax,Moneda,ValorEnPesetas,AnyEjercicio) " & _
                        " VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?)"
                Dim cmd As New OleDbCommand(strSQL)
                ' Thirteen slots, one for each placeholder, in the order of the column list.
                Dim colParam(12) As OleDbParameter

                ' The key value comes from the object itself; the INSERT does not ask the database
                ' to generate one.
                colParam(0) = New OleDbParameter("@Empresa", OleDb.OleDbType.Numeric)
                colParam(0).Value = Me.Empresa

                colParam(1) = New OleDbParameter("@Nombre", OleDb.OleDbType.LongVarWChar)
                colParam(1).Value = o(Nombre)

                colParam(2) = New OleDbParameter("@ejerCerrado", OleDb.OleDbType.Boolean)
                colParam(2).Value = Me.EjerCerrado

                colParam(3) = New OleDbParameter("@CIF", OleDb.OleDbType.LongVarWChar)
                colParam(3).Value = o(CIF)

                colParam(4) = New OleDbParameter("@Domicilio", OleDb.OleDbType.LongVarWChar)
                colParam(4).Value = o(Domicilio)

                colParam(5) = New OleDbParameter("@Poblacion", OleDb.OleDbType.LongVarWChar)
                colParam(5).Value = o(Poblacion)

                colParam(6) = New OleDbParameter("@Provincia", OleDb.OleDbType.LongVarWChar)
                colParam(6).Value = o(Provincia)

                colParam(7) = New OleDbParameter("@CodPostal", OleDb.OleDbType.LongVarWChar)
                colParam(7).Value = o(CodPostal)

                colParam(8) = New OleDbParameter("@Telefono", OleDb.OleDbType.LongVarWChar)
                colParam(8).Value = o(Telefono)

                colParam(9) = New OleDbParameter("@Fax", OleDb.OleDbType.LongVarWChar)
                colParam(9).Value = o(Fax)

                colParam(10) = New OleDbParameter("@Moneda", OleDb.OleDbType.LongVarWChar)
                colParam(10).Value = o(Moneda)

                colParam(11) = New OleDbParameter("@ValorEnPesetas", OleDb.OleDbType.Double)
                colParam(11).Value = Me.ValorEnPesetas

                colParam(12) = New OleDbParameter("@AnyEjercicio", OleDb.OleDbType.Numeric)
                colParam(12).Value = Me.AnyEjercicio

                Dim i As Integer
                For i = 0 To colParam.Length - 1
                    cmd.Parameters.Add(colParam(i))
                Next
                cmd.Connection = conn

                ' Here the whole column list is inserted; a duplicate key or a rejected value
                ' surfaces as an exception from this call.
                Dim intFilas As Integer = cmd.ExecuteNonQuery()

                conn.Close()

                If intFilas = 1 Then
                    res = True
                End If

            Else

                ' Delete removes rows by key alone; the other fields are not checked.
                If modificado = empMod.delete Then
                    Dim strSQL As String
                    ' One positional placeholder; parameter 0 supplies the key.
                    strSQL = "DELETE FROM Empresas WHERE empresa=?;"
                    Dim cmd As New OleDbCommand(strSQL)
                    Dim colParam(0) As OleDbParameter

                    colParam(0) = New OleDbParameter("@empresa", OleDb.OleDbType.Numeric)
                    colParam(0).Value = Me.Empresa

                    Dim i As Integer
                    For i = 0 To colParam.Length - 1
                        cmd.Parameters.Add(colParam(i))
                    Next
                    cmd.Connection = conn
                    Dim intFilas As Integer = cmd.ExecuteNonQuery()
                    conn.Close()

                    ' As with the other branches, success means exactly one row was affected.
                    If intFilas = 1 Then
                        res = True
                    End If
                End If
            End If

        Catch ex As Exception
            ' Wrapping turns the original exception into a generic one; callers can only inspect
            ' its message text.
            Throw New Exception(ex.ToString)
        Finally
            ' Runs on every path, including the early Return in the UPDATE branch.
            If conn IsNot Nothing Then conn.Close()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Raises PropertyChanged only on a real change, which holds for every setter here.
    ''' </summary>
    Public Property modificado() As empMod
        Get
            Return Me.modificado1
        End Get
        Set(ByVal value As empMod)
            If value <> Me.modificado1 Then
                Me.modificado1 = value
                OnPropertyChanged("modificado")
            End If
        End Set
    End Property
    Private modificado1 As empMod

    Public Property Empresa() As Integer
        Get
            Return Me.Empresa1
        End Get
        Set(ByVal value As Integer)
            If value <> Me.Empresa1 Then
                Me.Empresa1 = value
                OnPropertyChanged("Empresa")
            End If
        End Set
    End Property
    Private Empresa1 As Integer

    ''' <summary>
    ''' The comparison uses the incoming value, but what is stored is the value after truncation by
    ''' L.
    ''' </summary>
    Public Property Nombre() As String
        Get
            Return Me.Nombre1
        End Get
        Set(ByVal value As String)
            If value <> Me.Nombre1 Then
                Me.Nombre1 = L(value)
                OnPropertyChanged("Nombre")
            End If
        End Set
    End Property
    Private Nombre1 As String

    Public Property EjerCerrado() As Boolean
        Get
            Return Me.EjerCerrado1
        End Get
        Set(ByVal value As Boolean)
            If value <> Me.EjerCerrado1 Then
                Me.EjerCerrado1 = value
                OnPropertyChanged("EjerCerrado")
            End If
        End Set
    End Property
    Private EjerCerrado1 As Boolean

    Public Property CIF() As String
        Get
            Return Me.CIF1
        End Get
        Set(ByVal value As String)
            If value <> Me.CIF1 Then
                Me.CIF1 = L(value)
                OnPropertyChanged("CIF")
            End If
        End Set
    End Property
    Private CIF1 As String

    Public Property Domicilio() As String
        Get
            Return Me.Domicilio1
        End Get
        Set(ByVal value As String)
            If value <> Me.Domicilio1 Then
                Me.Domicilio1 = L(value)
                OnPropertyChanged("Domicilio")
            End If
        End Set
    End Property
    Private Domicilio1 As String

    Public Property Poblacion() As String
        Get
            Return Me.Poblacion1
        End Get
        Set(ByVal value As String)
            If value <> Me.Poblacion1 Then
                Me.Poblacion1 = L(value)
                OnPropertyChanged("Poblacion")
            End If
        End Set
    End Property
    Private Poblacion1 As String

    Public Property Provincia() As String
        Get
            Return Me.Provincia1
        End Get
        Set(ByVal value As String)
            If value <> Me.Provincia1 Then
                Me.Provincia1 = L(value)
                OnPropertyChanged("Provincia")
            End If
        End Set
    End Property

    Private Provincia1 As String

    Public Property CodPostal() As String
        Get
            Return Me.CodPostal1
        End Get
        Set(ByVal value As String)
            If value <> Me.CodPostal1 Then
                Me.CodPostal1 = L(value)
                OnPropertyChanged("CodPostal")
            End If
        End Set
    End Property
    Private CodPostal1 As String

    Public Property Telefono() As String
        Get
            Return Me.Telefono1
        End Get
        Set(ByVal value As String)
            If value <> Me.Telefono1 Then
                Me.Telefono1 = L(value)
                OnPropertyChanged("Telefono")
            End If
        End Set
    End Property
    Private Telefono1 As String

    Public Property Fax() As String
        Get
            Return Me.Fax1
        End Get
        Set(ByVal value As String)
            If value <> Me.Fax1 Then
                Me.Fax1 = L(value)
                OnPropertyChanged("Fax")
            End If
        End Set
    End Property
    Private Fax1 As String

    Public Property Moneda() As String
        Get
            Return Me.Moneda1
        End Get
        Set(ByVal value As String)
            If value <> Me.Moneda1 Then
                Me.Moneda1 = L(value)
                OnPropertyChanged("Moneda")
            End If
        End Set
    End Property
    Private Moneda1 As String

    Public Property ValorEnPesetas() As Double
        Get
            Return Me.ValorEnPesetas1
        End Get
        Set(ByVal value As Double)
            If value <> Me.ValorEnPesetas1 Then
                Me.ValorEnPesetas1 = value
                OnPropertyChanged("ValorEnPesetas")
            End If
        End Set
    End Property
    Private ValorEnPesetas1 As Double

    Public Property AnyEjercicio() As Integer
        Get
            Return Me.AnyEjercicio1
        End Get
        Set(ByVal value As Integer)
            If value <> Me.AnyEjercicio1 Then
                Me.AnyEjercicio1 = value
                OnPropertyChanged("AnyEjercicio")
            End If
        End Set
    End Property
    Private AnyEjercicio1 As Integer

    ''' <summary>
    ''' Cuts text to its first 50 characters. For example, a 60-character name keeps characters 1 to
    ''' 50, and a 50-character one is returned unchanged. Len of Nothing is 0, so Nothing passes
    ''' through as is.
    ''' </summary>
    Public Function L(ByVal value As String) As String
        If Len(value) > 50 Then
            Return value.Substring(0, 50)
        Else
            Return value
        End If

    End Function

#Region "INotifyPropertyChanged Members"
    ''' <summary>
    ''' Overridable so a subclass can add work on each change; listeners receive the public property
    ''' name, such as "Nombre".
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region


    ''' <summary>
    ''' Loads every row of Empresas into new CEmp objects. It returns them as an array and also
    ''' repopulates the shared BLemp list with the same instances. Errors are rethrown wrapped, like
    ''' in UpdateEmpresa.
    ''' </summary>
    Public Shared Function getEmp(ByVal u As CUsuario, Optional ByVal mappath As String = "") As CEmp()

        Dim acEmp(-1) As CEmp

        Dim conn As OleDbConnection = Nothing
            Try

            conn = New OleDbConnection(u.sconncontajunfor(mappath))
                conn.Open()

                Dim adp As New OleDbDataAdapter

                Dim strSQL As String
            ' No WHERE or ORDER BY, so the result order is whatever the provider returns.
            strSQL = "SELECT * FROM Empresas "
            Dim cmd As New OleDbCommand(strSQL, conn)

            adp.SelectCommand = cmd

                Dim dsContasConta As New DataSet
                Try

                ' Only this inner handler disposes the adapter; its Catch rethrows unchanged, and
                ' the outer Catch then wraps the error.
                adp.Fill(dsContasConta, "Empresas")
                Catch excSQL As Exception
                Throw excSQL
            Finally
                    adp.Dispose()
                End Try


                ' Fill always names a table here, so this test guards only the case where no table
                ' was added; an empty table passes and yields an empty array.
                If dsContasConta.Tables.Count = 0 Then
                    Throw New Exception("Tabla empresas vacía.")
                Else
                    ' Clearing before the loop means a failure partway through leaves BLemp with
                    ' only the rows read so far.
                    BLemp.Clear()
                    Dim row As DataRow
                    Dim emp As CEmp
                    Dim nr2 As Integer = dsContasConta.Tables(0).Rows.Count - 1
                    Dim nR As Integer
                    For nR = 0 To nr2
                        row = dsContasConta.Tables(0).Rows(nR)
                        emp = New CEmp

                        ' Text columns go through o, so nulls become empty strings; EjerCerrado,
                        ' ValorEnPesetas and AnyEjercicio are converted directly with CBool, CDbl
                        ' and CInt.
                        emp.Empresa = CInt(o(row("Empresa")))
                        emp.Nombre = o(row("Nombre"))
                        emp.EjerCerrado = CBool(row("EjerCerrado"))
                        emp.CIF = o(row("CIF"))
                        emp.Domicilio = o(row("Domicilio"))
                        emp.Poblacion = o(row("Poblacion"))
                        emp.Provincia = o(row("Provincia"))

                        emp.CodPostal = o(row("CodPostal"))
                        emp.Telefono = o(row("Telefono"))
                        emp.Fax = o(row("Fax"))
                        emp.Moneda = o(row("Moneda"))


                        emp.ValorEnPesetas = CDbl(row("ValorEnPesetas"))
                        emp.AnyEjercicio = CInt(row("AnyEjercicio"))

                        ' Growing by one per row: with 3 elements the upper bound becomes 3, so
                        ' the array holds 4 and the new object goes in at index 3.
                        ReDim Preserve acEmp(acEmp.Length)
                        acEmp(acEmp.Length - 1) = emp

                        ' Setting properties above already raised PropertyChanged, but the object
                        ' had no listeners until it is added to the bound list here.
                        BLemp.Add(emp)

                        row = Nothing
                    Next

                End If

            Catch ex As Exception
                Throw New Exception(ex.ToString)
            Finally

                ' Closing is wrapped in its own Try because conn is still Nothing if the
                ' connection could not be created; that error and any other error on close are
                ' ignored.
                Try
                    conn.Close()
                Catch ex As Exception

                End Try

            End Try

            Return acEmp

    End Function

    ''' <summary>
    ''' Converts a field value to text: DBNull becomes an empty string and anything else goes
    ''' through CStr. The Try only wraps the DBNull test.
    ''' </summary>
    Public Shared Function o(ByVal value As Object) As String


        Try
            If value Is DBNull.Value Then
                Return ""
            End If

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try

        ' Non-string values such as numbers are turned into text here; getEmp relies on this and
        ' then converts Empresa back with CInt.
        Return CStr(value)

    End Function
End Class
