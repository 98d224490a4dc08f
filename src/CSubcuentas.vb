' Keeps one row of the Subcuentas table as a bindable object and moves it to and from the database
' through OleDb. The shared readers (getSubcuentas, getNumSubcuentas, getSubCtaTitulo,
' ExisteSubcuenta) each open their own connection from u.sconncontajunfor and close it in Finally.
' getSubcuentas also fills Debe/Haber and Debeant/Haberant from sums over the diario table. Writes
' go through UpdateSubcuenta, which chooses UPDATE, INSERT or DELETE from the modificado state, so
' callers must set that state before calling it. ImportarSubcuentas parses fixed-width text lines
' into objects and writes them all inside one transaction on a shared connection; each property
' with a backing field raises PropertyChanged only when its value actually changes.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Globalization


''' <summary>
''' Implements INotifyPropertyChanged so that a BindingList of these objects, as returned by
''' getSubcuentas, raises ListChanged when a field of an item changes.
''' </summary>
Public Class CSubcuentas
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Search text read by IsSubcuenta: a numeric value selects by account number, and any other
    ''' text selects by title substring.
    ''' </summary>
    Public subCtaABuscar As String
    ''' <summary>
    ''' Pending-write state read by UpdateSubcuenta. modified runs an UPDATE and switches to INSERT
    ''' when no row matched, isNew runs an INSERT and delete runs a DELETE. noChanges and
    ''' dontCreateNew write nothing and make UpdateSubcuenta return False.
    ''' </summary>
    Public Enum SubCtaMod
        noChanges
        modified
        isNew
        delete
        dontCreateNew
    End Enum


    

    ''' <summary>
    ''' Writes this object according to modificado and returns True only when the statement affected
    ''' exactly one row. When objConn is omitted, it opens and closes its own connection and runs
    ''' without a transaction. When objConn is given, the commands join tr and the connection is
    ''' left open for the caller. Parameters bind by position to the ? placeholders, so their order
    ''' must follow each SQL text, whatever their names.
    ''' </summary>
    Public Function UpdateSubcuenta(ByVal u As CUsuario, Optional ByVal objConn As OleDb.OleDbConnection = Nothing, _
    Optional ByVal tr As OleDb.OleDbTransaction = Nothing) As Boolean

        Dim b As Boolean = False
        Dim connFromCaller As Boolean

        Try

            ' Assumes the caller's connection at first. The flag is cleared below only when this
            ' method creates its own connection, and Finally reads it to decide whether to close.
            connFromCaller = True

            If objConn Is Nothing Then
                connFromCaller = False

                objConn = New System.Data.OleDb.OleDbConnection(u.sconncontajunfor(""))
                objConn.Open()

            End If

            Dim p() As OleDbParameter
            Dim i As Integer

            ' Runs at most once: every path leaves the loop through Exit While or a GoTo.
            While modificado = SubCtaMod.modified

                Dim instruc As String = "UPDATE [Subcuentas] " & _
                            " SET Titulo=?,domicilio=?,poblacion=?,codPostal=?,provincia=?,nif=?,documento=?,Regularizar=?,reperSoportado=? WHERE Subcuenta=?"

                Dim objCmd As OleDbCommand = New OleDbCommand(instruc)

                ' Only the caller's connection gets the transaction attached. An own connection is
                ' bound later through Connection, with no transaction.
                If (connFromCaller) Then
                    objCmd = New OleDbCommand(instruc, objConn, tr)
                End If


                ' Ten parameters: the nine text columns in SET order, then Subcuenta for the WHERE
                ' clause as the last placeholder.
                ReDim p(9)

                p(0) = New OleDbParameter("@titulo", OleDbType.LongVarWChar)
                ' doConvert turns Nothing or DBNull into an empty string, so blank fields are sent
                ' as empty text rather than NULL.
                p(0).Value = doConvert(titulo)
                p(1) = New OleDbParameter("@domicilio", OleDbType.LongVarWChar)
                p(1).Value = doConvert(domicilio)
                p(2) = New OleDbParameter("@poblacion", OleDbType.LongVarWChar)
                p(2).Value = doConvert(poblacion)
                p(3) = New OleDbParameter("@codPostal", OleDbType.LongVarWChar)
                p(3).Value = doConvert(codPostal)
                p(4) = New OleDbParameter("@provincia", OleDbType.LongVarWChar)
                p(4).Value = doConvert(provincia)
                p(5) = New OleDbParameter("@nif", OleDbType.LongVarWChar)
                p(5).Value = doConvert(nif)
                p(6) = New OleDbParameter("@documento", OleDbType.LongVarWChar)
                p(6).Value = doConvert(documento)
                p(7) = New OleDbParameter("@Regularizar", OleDbType.LongVarWChar)
                p(7).Value = doConvert(Regularizar)
                p(8) = New OleDbParameter("@reperSoportado", OleDbType.LongVarWChar)
                p(8).Value = doConvert(ReperSoportado)
                p(9) = New OleDbParameter("@Subcuenta", OleDbType.Numeric)
                p(9).Value = subcuenta

                For i = 0 To p.Length - 1
                    objCmd.Parameters.Add(p(i))
                Next

                objCmd.Connection = objConn

                Dim res As Integer

                res = objCmd.ExecuteNonQuery()

                ' No row matched this subcuenta, so the state switches to isNew and the loop ends
                ' with the connection still open; the INSERT block below runs next. For example,
                ' modified with subcuenta 4300 absent from the table gives res 0 and then an
                ' INSERT of 4300. The setter also raises PropertyChanged for this switch.
                If (res = 0) Then
                    modificado = SubCtaMod.isNew
                    Exit While
                End If

                If (Not connFromCaller) Then
                    objConn.Close()
                End If

                ' One updated row means success. Any other count ends the method with b False.
                If (res = 1) Then
                    b = True
                    GoTo FinFn
                Else
                    GoTo NextPart
                End If

            End While


            ' Reached for objects the caller marked isNew, or for objects switched to isNew after
            ' an UPDATE that matched nothing.
            If modificado = SubCtaMod.isNew Then

                Dim instruc As String = "INSERT INTO [Subcuentas] " & _
                            " (Subcuenta,Titulo,domicilio,poblacion,codPostal,provincia,nif,documento,Regularizar,reperSoportado) " & _
                            " VALUES (?,?,?,?,?,?,?,?,?,?)"

                Dim objCmd As OleDbCommand = New OleDbCommand(instruc)

                If (connFromCaller) Then
                    objCmd = New OleDbCommand(instruc, objConn, tr)
                End If

                ReDim p(9)

                ' Here Subcuenta comes first, matching its position in the INSERT column list.
                p(0) = New OleDbParameter("@subcuenta", OleDbType.Numeric)
                p(0).Value = subcuenta
                p(1) = New OleDbParameter("@titulo", OleDbType.LongVarWChar)
                p(1).Value = doConvert(titulo)
                p(2) = New OleDbParameter("@domicilio", OleDbType.LongVarWChar)
                p(2).Value = doConvert(domicilio)
                p(3) = New OleDbParameter("@poblacion", OleDbType.LongVarWChar)
                p(3).Value = doConvert(poblacion)
                p(4) = New OleDbParameter("@codPostal", OleDbType.LongVarWChar)
                p(4).Value = doConvert(codPostal)
                p(5) = New OleDbParameter("@provincia", OleDbType.LongVarWChar)
                p(5).Value = doConvert(provincia)
                p(6) = New OleDbParameter("@nif", OleDbType.LongVarWChar)
                p(6).Value = doConvert(nif)
                p(7) = New OleDbParameter("@documento", OleDbType.LongVarWChar)
                p(7).Value = doConvert(documento)
                p(8) = New OleDbParameter("@Regularizar", OleDbType.LongVarWChar)
                p(8).Value = doConvert(Regularizar)
                p(9) = New OleDbParameter("@reperSoportado", OleDbType.LongVarWChar)
                p(9).Value = doConvert(ReperSoportado)

                For i = 0 To p.Length - 1
                    objCmd.Parameters.Add(p(i))
                Next

                objCmd.Connection = objConn

                Dim res As Integer

                res = objCmd.ExecuteNonQuery()

                If (Not connFromCaller) Then
                    objConn.Close()
                End If

                If (res = 1) Then
                    b = True
                    GoTo FinFn
                Else
                    GoTo NextPart
                End If

            End If

            ' Deletes by number only, and 0 affected rows returns False. The states noChanges and
            ' dontCreateNew pass through all three blocks and also return False.
            If modificado = SubCtaMod.delete Then

                Dim instruc As String = "DELETE FROM subcuentas WHERE subcuenta=?;"

                Dim objCmd As OleDbCommand = New OleDbCommand(instruc)

                If (connFromCaller) Then
                    objCmd = New OleDbCommand(instruc, objConn, tr)
                End If

                ReDim p(0)

                p(0) = New OleDbParameter("@subcuenta", OleDbType.Numeric)
                p(0).Value = subcuenta

                For i = 0 To p.Length - 1
                    objCmd.Parameters.Add(p(i))
                Next

                objCmd.Connection = objConn

                Dim res As Integer

                res = objCmd.ExecuteNonQuery()

                If (Not connFromCaller) Then
                    objConn.Close()
                End If

                If (res = 1) Then
                    b = True
                Else

                End If


            End If


NextPart:



        Catch ex As Exception
            ' Rewraps any failure as a plain Exception whose message is the full text of the
            ' original, so callers do not see the original exception type.
            Throw New Exception(ex.ToString)
        Finally
            ' Closes only a connection this method opened. Closing one that was already closed
            ' above has no effect.
            If Not connFromCaller AndAlso objConn IsNot Nothing Then objConn.Close()
        End Try

FinFn:



        Return b

    End Function


    Dim modificado1 As SubCtaMod = SubCtaMod.noChanges
    ''' <summary>
    ''' Raises PropertyChanged only on a real change. UpdateSubcuenta can itself move the state to
    ''' isNew, which also notifies listeners.
    ''' </summary>
    Public Property modificado As SubCtaMod
        Get
            Return modificado1
        End Get
        Set(ByVal value As SubCtaMod)

            If value = modificado1 Then
                Exit Property
            End If

            modificado1 = value
            OnPropertyChanged("modificado")

        End Set
    End Property


    ''' <summary>
    ''' Marks the object for deletion. A row still in isNew never reached the database, so it
    ''' becomes dontCreateNew and UpdateSubcuenta will write nothing. dontCreateNew stays as it is,
    ''' and any other state becomes delete.
    ''' </summary>
    Public Sub setToDelete()


        If modificado = SubCtaMod.isNew Then
            modificado = SubCtaMod.dontCreateNew
            Exit Sub
        End If

        If (modificado = SubCtaMod.dontCreateNew) Then
            Exit Sub
        End If

        modificado = SubCtaMod.delete

    End Sub


    ''' <summary>
    ''' Sets the state directly, with none of the transitions that setToDelete applies.
    ''' </summary>
    Public Sub setModifState(ByVal estado As SubCtaMod)

        modificado = estado

    End Sub


    ''' <summary>
    ''' Returns the subcuentas numbered from subCtaDesde to subCtaHasta inclusive, ordered by
    ''' number. When empEjer is above zero, each item also gets its Debe/Haber sums for that
    ''' empresa. If the CEmp.BLemp record for empEjer - 1 has EjerCerrado False, each item also gets
    ''' the sums for empEjer - 1 in Debeant/Haberant.
    ''' </summary>
    Public Shared Function getSubcuentas(ByVal u As CUsuario, ByVal subCtaDesde As Integer, _
                                           ByVal subCtaHasta As Integer, _
    ByVal empEjer As Integer) As BindingList(Of CSubcuentas)

        Dim objConn As OleDb.OleDbConnection = Nothing

        Dim Subcuentas = New System.ComponentModel.BindingList(Of CSubcuentas)

        Try

            'First get last ejer in use
            'call getemp


            CEmp.getEmp(u, "")
            Dim q = From cur As CEmp In CEmp.BLemp _
                    Where cur.Empresa = empEjer


            ' Looks up the record whose Empresa is one less than empEjer; for example, empEjer 7
            ' checks Empresa 6.
            Dim q1 = From cur As CEmp In CEmp.BLemp _
                    Where cur.Empresa = empEjer - 1
            Dim ejerAnteriorAbierto As Boolean = False

            If q.Count = 0 Then

            End If


            ' Only the first match is inspected. A closed year leaves ejerAnteriorAbierto False,
            ' an open one sets it True, and no match also leaves it False.
            If Not q1 Is Nothing AndAlso q1.Count <> 0 Then
                For Each ejer In q1
                    If ejer.EjerCerrado = True Then
                        Exit For
                    End If
                    ejerAnteriorAbierto = True
                    Exit For
                Next
            End If


            ' The connection is opened after the CEmp lookup, so a failure in that lookup reaches
            ' Finally with objConn still Nothing.
            objConn = New System.Data.OleDb.OleDbConnection(u.sconncontajunfor(""))
            objConn.Open()


            Dim objDa1 As OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter

            Dim instruc As String = "SELECT Subcuenta,Titulo,domicilio,poblacion,codPostal,provincia,nif,documento,Regularizar,reperSoportado" & _
                " FROM Subcuentas WHERE Subcuenta>=? AND SubCuenta<=? ORDER BY Subcuenta"

            Dim objCmd As OleDbCommand = New OleDbCommand(instruc, objConn)
            Dim i As Integer

            ' Both placeholders bind by position, despite sharing a name: p(0) is the lower bound
            ' and p(1) the upper.
            Dim p(1) As OleDbParameter
            p(0) = New OleDbParameter("@subcuenta", OleDbType.Integer)
            p(0).Value = subCtaDesde

            p(1) = New OleDbParameter("@subcuenta", OleDbType.Integer)
            p(1).Value = subCtaHasta

           
            For i = 0 To p.Length - 1
                objCmd.Parameters.Add(p(i))
            Next

 
            objDa1.SelectCommand = objCmd


            Dim objDS1 As New System.Data.DataSet

            Try
                objDa1.Fill(objDS1, "Subcuentas")

            Catch ex As Exception
                Throw New Exception(ex.ToString)
            Finally
                objDa1.Dispose()
            End Try

            ' A range with no rows still fills an empty table and returns an empty list. This
            ' check covers only the case where Fill created no table at all.
            If (objDS1.Tables.Count = 0) Then
                Throw New Exception("No se halló la subcuenta.")
            End If

            For i = 0 To objDS1.Tables(0).Rows.Count - 1

                Dim sC = New CSubcuentas

                ' CLng because subcuenta is Int64.
                sC.subcuenta = CLng(objDS1.Tables(0).Rows(i).Item("subcuenta"))
                sC.titulo = doConvert(objDS1.Tables(0).Rows(i).Item("titulo"))
                sC.domicilio = doConvert(objDS1.Tables(0).Rows(i).Item("domicilio"))
                sC.poblacion = doConvert(objDS1.Tables(0).Rows(i).Item("poblacion"))
                sC.provincia = doConvert(objDS1.Tables(0).Rows(i).Item("provincia"))
                sC.codPostal = doConvert(objDS1.Tables(0).Rows(i).Item("codpostal"))
                ' documento1 and Regularizar1 are set through their backing fields, so these two
                ' raise no PropertyChanged while the other fields do.
                sC.documento1 = doConvert(objDS1.Tables(0).Rows(i).Item("documento"))
                sC.Regularizar1 = doConvert(objDS1.Tables(0).Rows(i).Item("Regularizar"))
                sC.ReperSoportado = doConvert(objDS1.Tables(0).Rows(i).Item("reperSoportado"))
                sC.nif = doConvert(objDS1.Tables(0).Rows(i).Item("nif"))

                ' Each balance call opens its own connection and runs one aggregate query, so a
                ' range of N accounts costs up to 2N extra queries.
                If empEjer > 0 Then
                    sC.getSaldoCtas(u, empEjer)

                    If ejerAnteriorAbierto Then
                        sC.getSaldoCtasEjerAnterior(u, empEjer - 1)
                    End If

                End If

                Subcuentas.Add(sC)

            Next

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            Try
                ' The inner Try absorbs any failure of Close, including a NullReferenceException
                ' when objConn was never created.
                objConn.Close()
            Catch ex As Exception

            End Try

        End Try

FinFn:

        Return Subcuentas

    End Function

    ''' <summary>
    ''' Returns every subcuenta number in ascending order. An empty table throws instead of
    ''' returning an empty array.
    ''' </summary>
    Public Shared Function getNumSubcuentas(ByVal u As CUsuario) As Integer()

        Dim ret() As Integer = {}
        Dim objConn As OleDb.OleDbConnection = Nothing

        Try

            'First get last ejer in use
            'call getemp

            objConn = New System.Data.OleDb.OleDbConnection(u.sconncontajunfor(""))
            objConn.Open()

            Dim objDa1 As OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter


            Dim instruc As String = "SELECT Subcuenta FROM Subcuentas ORDER BY Subcuenta"

            Dim objCmd As OleDbCommand = New OleDbCommand(instruc, objConn)


            objDa1.SelectCommand = objCmd


            Dim objDS1 As New System.Data.DataSet


            Try
                objDa1.Fill(objDS1, "Subcuentas")
            Catch ex As Exception
                Throw New Exception(ex.ToString)
            Finally
                objDa1.Dispose()
            End Try

            If (objDS1.Tables.Count = 0) Then
                Throw New Exception("No se halló la tabla subcuenta.")
            End If

            If (objDS1.Tables(0).Rows.Count = 0) Then
                Throw New Exception("La tabla subcuenta está vacía.")
            End If
            Dim i As Integer
            Dim count As Integer = objDS1.Tables(0).Rows.Count
            ' Sized to the row count: 3 rows gives indexes 0 to 2.
            ReDim ret(count - 1)

            For i = 0 To objDS1.Tables(0).Rows.Count - 1
                ' CInt narrows the stored number. A value outside the Integer range throws
                ' OverflowException, which the outer Catch rewraps.
                ret(i) = CInt(objDS1.Tables(0).Rows(i).Item("subcuenta"))

            Next

      
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            Try
                objConn.Close()
            Catch ex As Exception

            End Try

        End Try

FinFn:

        Return ret

    End Function

    ''' <summary>
    ''' Compares the eight text fields after doConvert, so Nothing and an empty string count as
    ''' equal. subcuenta, nif and the balances are not compared. If sc2 is Nothing, the
    ''' NullReferenceException comes back rewrapped.
    ''' </summary>
    Public Function SonIguales(ByVal sc2 As CSubcuentas) As Boolean

        Try

            With Me

                If doConvert(.titulo) <> doConvert(sc2.titulo) Then
                    Return False
                End If
                If doConvert(.domicilio) <> doConvert(sc2.domicilio) Then
                    Return False
                End If
                If doConvert(.poblacion) <> doConvert(sc2.poblacion) Then
                    Return False
                End If
                If doConvert(.provincia) <> doConvert(sc2.provincia) Then
                    Return False
                End If
                If doConvert(.codPostal) <> doConvert(sc2.codPostal) Then
                    Return False
                End If
                If doConvert(.documento) <> doConvert(sc2.documento) Then
                    Return False
                End If
                If doConvert(.Regularizar) <> doConvert(sc2.Regularizar) Then
                    Return False
                End If
                If doConvert(.ReperSoportado) <> doConvert(sc2.ReperSoportado) Then
                    Return False
                End If

            End With

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Maps DBNull and Nothing to an empty string. Any other value goes through VB's implicit
    ''' conversion to String, so a number such as 12 comes back as "12".
    ''' </summary>
    Public Shared Function doConvert(ByVal value As Object) As String

        If (value Is System.DBNull.Value) Then
            Return ""
        End If

        If value Is Nothing Then
            Return ""
        End If

        Return value

    End Function

    ''' <summary>
    ''' Returns the Titulo of one subcuenta. If the number does not exist, Rows(0) throws, and the
    ''' caller receives the rewrapped exception rather than an empty string.
    ''' </summary>
    Public Shared Function getSubCtaTitulo(ByVal u As CUsuario, ByVal subcuenta As Integer, ByVal empEjer1 As Integer) As String

        Dim objConn As OleDb.OleDbConnection = Nothing
        Dim resp As String = ""

        Try

            'First get last ejer in use
            'call getemp

            objConn = New System.Data.OleDb.OleDbConnection(u.sconncontajunfor(""))
            objConn.Open()

            Dim objDa1 As OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter
            Dim instruc As String = "SELECT Subcuenta,Titulo,domicilio,poblacion,codPostal,provincia,nif" & _
                " FROM Subcuentas "
            instruc += " WHERE subcuenta=?;"

            Dim objCmd As OleDbCommand = New OleDbCommand(instruc, objConn)
            Dim i As Integer

            Dim p(0) As OleDbParameter
            p(0) = New OleDbParameter("@subcuenta", OleDbType.Integer)
            p(0).Value = subcuenta

            For i = 0 To p.Length - 1
                objCmd.Parameters.Add(p(i))
            Next

            objDa1.SelectCommand = objCmd


            Dim objDS1 As System.Data.DataSet = New System.Data.DataSet

            Try
                objDa1.Fill(objDS1, "Subcuentas")

            Catch ex As Exception
                Throw New Exception(ex.ToString)
            Finally
                objDa1.Dispose()
            End Try

            If (objDS1.Tables.Count = 0) Then
                Throw New Exception("No se halló la subcuenta.")
            End If

            ' A single fixed pass over row 0. The other fields are filled, but only titulo is
            ' returned.
            For i = 0 To 0

                Dim sC = New CSubcuentas
                ' doConvert reads a DBNull in any of the text columns as "".
                sC.subcuenta = CLng(objDS1.Tables(0).Rows(i).Item("subcuenta"))
                sC.titulo = doConvert(objDS1.Tables(0).Rows(i).Item("titulo"))
                sC.domicilio = doConvert(objDS1.Tables(0).Rows(i).Item("domicilio"))
                sC.poblacion = doConvert(objDS1.Tables(0).Rows(i).Item("poblacion"))
                sC.provincia = doConvert(objDS1.Tables(0).Rows(i).Item("provincia"))
                sC.codPostal = doConvert(objDS1.Tables(0).Rows(i).Item("codpostal"))
                sC.nif = doConvert(objDS1.Tables(0).Rows(i).Item("nif"))
                resp = sC.titulo
            Next

          
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            Try
                objConn.Close()
            Catch ex As Exception

            End Try
            
        End Try

FinFn:

        Return resp

    End Function

    ''' <summary>
    ''' Account number, kept as Int64 and bound as a Numeric or Integer parameter in the queries.
    ''' </summary>
    Private subcuenta1 As Int64
    Public Property subcuenta() As Int64
        Get
            Return subcuenta1
        End Get
        Set(ByVal value As Int64)
            If value = subcuenta1 Then Exit Property
            subcuenta1 = value
            OnPropertyChanged("subcuenta")
        End Set
    End Property

    Private titulo1 As String
    Public Property titulo() As String
        Get
            Return titulo1
        End Get
        Set(ByVal value As String)
            If (value = titulo1) Then Exit Property
            titulo1 = value
            OnPropertyChanged("titulo")
        End Set
    End Property

    ''' <summary>
    ''' Fixed en-US culture, so saldo, saldoTotal and num use a comma for thousands and a dot for
    ''' decimals whatever the machine culture.
    ''' </summary>
    Public Shared us As New System.Globalization.CultureInfo("en-US")

    ''' <summary>
    ''' Balance of the current figures as text. The difference is shown as a positive number, with D
    ''' when Debe is at least Haber and H otherwise. For example, Debe 1500.5 and Haber 250 give
    ''' "1,250.50 D", Debe 20 and Haber 75.25 give "55.25 H", and equal sums give "0.00 D".
    ''' </summary>
    Public Property saldo As String
        Get

            If Debe >= Haber Then
                Return String.Format(us, "{0:##,###,##0.00} D", System.Math.Round(Debe - Haber, 2))
            Else
                Return String.Format(us, "{0:##,###,##0.00} H", System.Math.Round(Haber - Debe, 2))
            End If


        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' Same rule as saldo, applied to current plus previous figures. For example, Debe 100, Debeant
    ''' 50, Haber 30 and Haberant 20 compare 150 with 50 and give "100.00 D".
    ''' </summary>
    Public Property saldoTotal As String
        Get

            If Debe + Debeant >= Haber + Haberant Then
                Return String.Format(us, "{0:##,###,##0.00} D", System.Math.Round(Debe + Debeant - (Haber + Haberant), 2))
            Else
                Return String.Format(us, "{0:##,###,##0.00} H", System.Math.Round(-(Debe + Debeant) + Haber + Haberant, 2))
            End If

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' The sums start at 0, so an account never passed to getSaldoCtas shows "0.00 D".
    ''' </summary>
    Dim Debe1 As Double = 0
    Dim Haber1 As Double = 0
    Public Property Debe() As Double
        Get
            Return Debe1
        End Get
        Set(ByVal value As Double)
            If (value = Debe1) Then Exit Property
            Debe1 = value
            OnPropertyChanged("Debe")
        End Set
    End Property


    Public Property Haber() As Double
        Get
            Return Haber1
        End Get
        Set(ByVal value As Double)
            If (value = Haber1) Then Exit Property
            Haber1 = value
            OnPropertyChanged("Haber")
        End Set
    End Property

    Dim debeAnt1 As Double = 0
    Dim haberAnt1 As Double = 0
    Public Property Debeant() As Double
        Get
            Return debeAnt1
        End Get
        Set(ByVal value As Double)
            If (value = debeAnt1) Then Exit Property
            debeAnt1 = value
            OnPropertyChanged("Debeant")
        End Set
    End Property


    Public Property Haberant() As Double
        Get
            Return haberAnt1
        End Get
        Set(ByVal value As Double)
            If (value = haberAnt1) Then Exit Property
            haberAnt1 = value
            OnPropertyChanged("Haberant")
        End Set
    End Property


    ''' <summary>
    ''' Fills Debe and Haber with the sums of Debe and Haber in diario for this subcuenta and
    ''' empresa empEjer1, rounded to two decimals. GROUP BY Subcuenta with a fixed Subcuenta gives
    ''' at most one row. With no rows, the properties keep their earlier values. subcuenta must be
    ''' set before the call, since it is the second parameter.
    ''' </summary>
    Public Sub getSaldoCtas(ByVal u As CUsuario, ByVal empEjer1 As Integer)

        Dim objConn As OleDb.OleDbConnection = Nothing


        Dim ObjDa1 As OleDbDataAdapter = New OleDb.OleDbDataAdapter


        Try

            objConn = New System.Data.OleDb.OleDbConnection(u.sconncontajunfor(""))
            objConn.Open()


            Dim instruc As String = "SELECT Subcuenta, sum(Debe) AS TotDebe,sum(Haber) AS TotHaber" & _
                                    " FROM [diario]  WHERE empresa=? AND Subcuenta=? GROUP BY Subcuenta;"


            Dim objCmd As OleDbCommand = New OleDbCommand(instruc, objConn)
            Dim i As Integer

            Dim p(1) As OleDbParameter

            ' empresa first and Subcuenta second, matching the placeholder order.
            p(0) = New OleDbParameter("@empresa", OleDbType.Numeric)
            p(0).Value = empEjer1
            p(1) = New OleDbParameter("@Subcuenta", OleDbType.Numeric)
            p(1).Value = subcuenta

            For i = 0 To p.Length - 1
                objCmd.Parameters.Add(p(i))
            Next

            ObjDa1.SelectCommand = objCmd

            Dim objDs1 As New System.Data.DataSet

            ' A failed Fill goes on to the outer catch, which reports its cause.
            Try
                ObjDa1.Fill(objDs1)
            Catch ex As Exception
                Throw
            End Try

next1:

            ' Item(1) and Item(2) are TotDebe and TotHaber by their position in the SELECT list. A
            ' NULL sum leaves that property unchanged.
            If objDs1.Tables(0).Rows.Count <> 0 Then
                If Not objDs1.Tables(0).Rows(0).Item(1) Is System.DBNull.Value Then
                    ' Assigned twice, so PropertyChanged can fire once for the raw sum and again
                    ' for the rounded value.
                    Debe = CDbl(objDs1.Tables(0).Rows(0).Item(1))
                    Debe = System.Math.Round(Debe, 2)
                End If
                If Not objDs1.Tables(0).Rows(0).Item(2) Is System.DBNull.Value Then
                    Haber = CDbl(objDs1.Tables(0).Rows(0).Item(2))
                    Haber = System.Math.Round(Haber, 2)
                End If

            End If


            Try
                ObjDa1.Dispose()
            Catch ex As Exception

            End Try

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            objConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Same aggregate as getSaldoCtas, but for empresa empEjerAnt and written into Debeant and
    ''' Haberant. getSubcuentas calls it with empEjer - 1 only when that record is open.
    ''' </summary>
    Public Sub getSaldoCtasEjerAnterior(ByVal u As CUsuario, ByVal empEjerAnt As Integer)

        Dim objConn As OleDb.OleDbConnection = Nothing
        Dim objDa1 As OleDbDataAdapter = New OleDb.OleDbDataAdapter


        Try

            objConn = New System.Data.OleDb.OleDbConnection(u.sconncontajunfor(""))
            objConn.Open()

            Dim instruc As String = "SELECT Subcuenta, sum(Debe) AS TotDebe,sum(Haber) AS TotHaber" & _
                                    " FROM [diario]  WHERE empresa=? AND Subcuenta=? GROUP BY Subcuenta;"

            Dim objCmd As OleDbCommand = New OleDbCommand(instruc, objConn)
            Dim i As Integer

            Dim p(1) As OleDbParameter

            p(0) = New OleDbParameter("@empresa", OleDbType.Numeric)
            p(0).Value = empEjerAnt
            p(1) = New OleDbParameter("@Subcuenta", OleDbType.Numeric)
            p(1).Value = subcuenta

            For i = 0 To p.Length - 1
                objCmd.Parameters.Add(p(i))
            Next

            objDa1.SelectCommand = objCmd

            Dim objDs1 As New System.Data.DataSet

            Try
                objDa1.Fill(objDs1)
            Catch ex As Exception
                Throw
            End Try

next1:

            ' Column positions and NULL handling are the same as in getSaldoCtas.
            If objDs1.Tables(0).Rows.Count <> 0 Then
                If Not objDs1.Tables(0).Rows(0).Item(1) Is System.DBNull.Value Then
                    Debeant = CDbl(objDs1.Tables(0).Rows(0).Item(1))
                    Debeant = System.Math.Round(Debeant, 2)
                End If
                If Not objDs1.Tables(0).Rows(0).Item(2) Is System.DBNull.Value Then
                    Haberant = CDbl(objDs1.Tables(0).Rows(0).Item(2))
                    Haberant = System.Math.Round(Haberant, 2)
                End If

            End If


            Try
                objDa1.Dispose()
            Catch ex As Exception

            End Try

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            objConn.Close()
        End Try

    End Sub


    Dim domicilio1 As String
    Public Property domicilio() As String
        Get
            Return domicilio1
        End Get
        Set(ByVal value As String)
            If (value = domicilio1) Then Exit Property
            domicilio1 = value
            OnPropertyChanged("domicilio")
        End Set
    End Property


    Dim poblacion1 As String
    Public Property poblacion() As String
        Get
            Return poblacion1
        End Get
        Set(ByVal value As String)
            If (value = poblacion1) Then Exit Property
            poblacion1 = value
            OnPropertyChanged("poblacion")
        End Set
    End Property

    Dim codPostal1 As String
    Public Property codPostal() As String
        Get
            Return codPostal1
        End Get
        Set(ByVal value As String)
            If (value = codPostal1) Then Exit Property
            codPostal1 = value
            OnPropertyChanged("codPostal")
        End Set
    End Property

    Dim provincia1 As String
    Public Property provincia() As String
        Get
            Return provincia1
        End Get
        Set(ByVal value As String)
            If (value = provincia1) Then Exit Property
            provincia1 = value
            OnPropertyChanged("provincia")
        End Set
    End Property

    Dim nif1 As String
    Public Property nif() As String
        Get
            Return nif1
        End Get
        Set(ByVal value As String)
            If (value = nif1) Then Exit Property
            nif1 = value
            OnPropertyChanged("nif")
        End Set
    End Property


    Dim documento1 As String
    Public Property documento() As String
        Get
            Return documento1
        End Get
        Set(ByVal value As String)
            If (value = documento1) Then Exit Property
            documento1 = value
            OnPropertyChanged("documento")
        End Set
    End Property

    Dim Regularizar1 As String
    Public Property Regularizar() As String
        Get
            Return Regularizar1
        End Get
        Set(ByVal value As String)
            If (value = Regularizar1) Then Exit Property
            Regularizar1 = value
            OnPropertyChanged("Regularizar")
        End Set
    End Property

    Dim ReperSoportado1 As String
    Public Property ReperSoportado() As String
        Get
            Return ReperSoportado1
        End Get
        Set(ByVal value As String)
            If (value = ReperSoportado1) Then Exit Property
            ReperSoportado1 = value
            OnPropertyChanged("ReperSoportado")
        End Set
    End Property

    ''' <summary>
    ''' Search predicate that checks subCta against this instance's subCtaABuscar. Numeric text
    ''' matches only an equal account number, so "4300" matches account 4300 and never a title.
    ''' Other text matches when it appears anywhere in the title, ignoring case, so "banco" matches
    ''' "Caja y Banco". Any exception yields False.
    ''' </summary>
    Public Function IsSubcuenta(ByVal subCta As CSubcuentas) As Boolean

        Try
            ' IsNumeric accepts text such as "99999999999" that Integer.Parse rejects as too
            ' large. The resulting exception is swallowed below, and the method returns False.
            If IsNumeric(subCtaABuscar) AndAlso subCta.subcuenta = Integer.Parse(subCtaABuscar) Then
                Return True
            End If

            If IsNumeric(subCtaABuscar) Then
                Return False
            End If

            Dim x As Integer

            x = InStr(LCase(subCta.titulo), LCase(subCtaABuscar))

            If x <> 0 Then

                Return True
            End If

        Catch ex As Exception

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Called by each setter after its backing field changes. Being Overridable lets a derived
    ''' class add its own handling.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

    End Sub


    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Turns DBNull into an empty string and converts anything else with CStr.
    ''' </summary>
    Public Shared Function pre(ByVal e1 As Object) As String

        If e1 Is System.DBNull.Value Then
            e1 = ""
        End If

        pre = CStr(e1)

    End Function

    ''' <summary>
    ''' Normalises a number to en-US text. DBNull, Nothing and empty text give "0". Otherwise CDbl
    ''' under the current culture is tried first, and if it throws, the text is parsed with en-US
    ''' rules. For example, a Double 1234.5 gives "1234.5". If both conversions fail, the exception
    ''' reaches the caller.
    ''' </summary>
    Public Shared Function num(ByVal e1 As Object) As String
        Dim ret1 As String

        If e1 Is System.DBNull.Value Then
            Return "0"
        End If

        If Len(CStr(e1)) > 0 Then

            Try
                ret1 = CDbl(e1).ToString(us)
                Return ret1
            Catch ex As Exception
                ret1 = Double.Parse(CStr(e1), us).ToString(us)
                Return ret1
            End Try

        Else
            Return "0"
        End If
    End Function


    ''' <summary>
    ''' Returns True when at least one Subcuentas row has this number. A failing Fill is swallowed
    ''' and leaves no table, so a query error reads as False.
    ''' </summary>
    Public Shared Function ExisteSubcuenta(ByVal u As CUsuario, ByVal subCta As Integer) As Boolean

        Dim objConn As OleDb.OleDbConnection = Nothing
        Dim ret As Boolean = False

        Try

            'First get last ejer in use
            'call getemp

            objConn = New System.Data.OleDb.OleDbConnection(u.sconncontajunfor(""))
            objConn.Open()

            Dim objDa1 As OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter
            Dim instruc As String = "SELECT * FROM Subcuentas WHERE Subcuenta=? "
            Dim objCmd As OleDbCommand = New OleDbCommand(instruc, objConn)
            Dim i As Integer
            Dim p(0) As OleDbParameter
            p(0) = New OleDbParameter("@subcuenta", OleDbType.Integer)
            p(0).Value = subCta
            For i = 0 To p.Length - 1
                objCmd.Parameters.Add(p(i))
            Next

            objDa1.SelectCommand = objCmd

            Dim objDS1 As System.Data.DataSet = New System.Data.DataSet

            Try
                objDa1.Fill(objDS1, "Subcuentas")
            Catch ex As Exception  '---Not really an error, just return the empresa full'
            Finally
                objDa1.Dispose()
            End Try

            If objDS1.Tables.Count = 0 Then GoTo FinFn

            Dim count As Integer = objDS1.Tables(0).Rows.Count
            If count = 0 Then GoTo FinFn

            ' Returning from inside Try still runs Finally, which closes the connection.
            Return True

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            Try
                objConn.Close()
            Catch ex As Exception

            End Try

        End Try

FinFn:

        Return ret

    End Function

   
   
    ''' <summary>
    ''' Imports fixed-width lines into Subcuentas inside one transaction and returns how many lines
    ''' were passed to UpdateSubcuenta. Lines of the wrong length are skipped with a message in
    ''' sErr. An unparseable account number or an exception rolls everything back and stops the
    ''' import. A False from UpdateSubcuenta only adds a message, and the import goes on.
    ''' </summary>
    Public Shared Function ImportarSubcuentas(ByVal u As CUsuario, ByVal fromFile() As String, ByRef sErr As String) As Integer

        Dim objConn As OleDb.OleDbConnection = Nothing

        Dim tr As OleDbTransaction = Nothing

        Dim anchos() As Integer

        Dim ret As Integer = 0

        Try

            Dim i As Integer, j As Integer

            Dim att() As String

            sErr = ""

            ' Field widths in line order. The twelve fields add up to 161 characters, the only
            ' line length accepted.
            anchos = {12, 40, 15, 35, 25, 20, 5, 1, 5, 1, 1, 1}

            ReDim att(anchos.Length - 1)

            Dim pos As Integer
            Dim lenLine As Integer

            ' pos first accumulates the widths: 12+40+15+35+25+20+5+1+5+1+1+1 = 161.
            For i = 0 To anchos.Length - 1
                pos += anchos(i)
            Next

            lenLine = pos

            objConn = New System.Data.OleDb.OleDbConnection(u.sconncontajunfor(""))

            objConn.Open()

           
            ' One transaction on this connection covers all the writes. ExisteSubcuenta, called
            ' for each line, opens its own separate connection outside it.
            tr = objConn.BeginTransaction(IsolationLevel.ReadUncommitted)
            For i = 0 To fromFile.Length - 1
                pos = 0
                Dim line As String
                line = fromFile(i)
                If Len(line) <> lenLine Then
                    sErr = sErr & "Err.longitud linea " & (1 + i).ToString
                    Continue For
                End If
                ' Mid is 1-based, so field j starts at 1 plus the widths before it. The title
                ' takes columns 13 to 52, and the last field is column 161.
                pos = 1
                For j = 0 To anchos.Length - 1

                    Try
                        att(j) = Trim(Mid(line, pos, anchos(j)))
                    Catch ex As Exception
                        att(j) = "0"
                    End Try

                    pos = pos + anchos(j)

                Next j

                ' The last one-character field is rewritten from G to R and from O to S before
                ' storing. Other values pass through unchanged.
                If att(11) = "G" Then
                    att(11) = "R"
                ElseIf att(11) = "O" Then
                    att(11) = "S"
                End If

                ' Keeps fields 0 to 6 and 9 to 11. Fields 7 and 8 (column 153 and columns 154 to
                ' 158) are read but not stored. Field 2 becomes nif and field 3 domicilio, so the
                ' file order differs from the table's column order.
                Dim smallArr() As String = {att(0), pre(att(1)), pre(att(2)), pre(att(3)), pre(att(4)), pre(att(5)), pre(att(6)), _
                                             pre(att(9)), pre(att(10)), pre(att(11))}
                Dim sC As CSubcuentas
                Try
                    sC = New CSubcuentas
                    ' TryParse writes through the property, so on success subcuenta holds the
                    ' parsed number. A twelve-digit number exceeds the Integer range and fails the
                    ' parse, which aborts the whole import.
                    If Integer.TryParse(smallArr(0), sC.subcuenta) Then

                        With sC
                            .titulo = pre(smallArr(1))
                            .nif = pre(smallArr(2))
                            .domicilio = pre(smallArr(3))
                            .poblacion = pre(smallArr(4))
                            .provincia = pre(smallArr(5))
                            .codPostal = pre(smallArr(6))
                            .documento = pre(smallArr(7))
                            .Regularizar = pre(smallArr(8))
                            .ReperSoportado = pre(smallArr(9))
                         End With
                        
                        ' Existing numbers are updated and new ones inserted. Both calls pass
                        ' objConn and tr, so each write joins the transaction and the connection
                        ' stays open.
                        If ExisteSubcuenta(u, sC.subcuenta) Then



                            sC.modificado = SubCtaMod.modified
                            If Not sC.UpdateSubcuenta(u, objConn, tr) Then
                                sErr = sErr & "err.grabando linea " & (1 + i).ToString & " " & sC.subcuenta.ToString
                            End If

                        Else

                            sC.modificado = SubCtaMod.isNew
                            If Not sC.UpdateSubcuenta(u, objConn, tr) Then
                                sErr = sErr & "err.alta linea " & (1 + i).ToString & " " & sC.subcuenta.ToString
                            End If

                        End If

                        ' Counts every line that reached UpdateSubcuenta, whether or not the write
                        ' succeeded.
                        ret = ret + 1

                    Else
                        sErr = sErr & "error en línea " & (1 + i).ToString & " no se puede analizar subcuenta " & smallArr(0)
                        ' Rolls back every line written so far and jumps past Commit. ret still
                        ' returns the count reached, and sErr names the failing line.
                        tr.Rollback()
                        GoTo fin
                    End If


                Catch ex As Exception
                    sErr = sErr & "error en línea " & (1 + i).ToString & " " & ex.ToString
                    tr.Rollback()
                    GoTo fin
                End Try


            Next

            
            ' Committed only when no line aborted the import. Length errors and failed writes do
            ' not prevent the commit.
            tr.Commit()

fin:

        Catch ex As Exception
            ' Covers failures outside the per-line Try, such as opening the connection or
            ' beginning the transaction. It rolls back only when a transaction was started.
            If tr IsNot Nothing Then tr.Rollback()
            Throw New Exception(ex.ToString)
        Finally
            If Not objConn Is Nothing Then
                objConn.Close()
            End If
        End Try

        Return ret

    End Function

End Class
