' Represents one line (partida) of the Diario ledger table and also holds the shared routines that
' read, write and restructure that table through OleDb. Each instance tracks its own edit state: a
' setter that stores a different value raises PropertyChanged, which also moves a clean object to
' modified, and UpdateAsiento then sends an UPDATE, INSERT or DELETE according to that state.
' Loader functions build objects through Create and reset the state to noChanges afterwards. The
' bulk routines (import, renumbering, year closing and its cancellation, deletion) open their own
' connection, work inside transactions and report failures through a ByRef error string. Dates are
' kept as yyyyMMdd text, both in the object and in the table.
Imports System.ComponentModel
Imports System.Data.OleDb
Public Class CDiario
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Edit state that decides what UpdateAsiento sends to the database. A freshly constructed
    ''' object starts at noChanges, the zero value.
    ''' </summary>
    Public Enum DiarioMod
        noChanges = 0
        modified = 1
        isNew = 2
        ''' <summary>
        ''' Marks a stored line for removal by its Partida.
        ''' </summary>
        delete = 3
        ''' <summary>
        ''' A line that was new and was then discarded. UpdateAsiento matches none of its branches
        ''' for this state and writes nothing, and setToDelete leaves it unchanged.
        ''' </summary>
        dontCreateNew = 4
    End Enum

    ''' <summary>
    ''' Partida is the row key: UPDATE and DELETE locate the row by it. INSERT does not send it, and
    ''' the loaders fill it from the table.
    ''' </summary>
    Private partida1 As Integer
    Private emp1, asiento1 As Integer
    ''' <summary>
    ''' Date kept as eight-character yyyyMMdd text; the fecha property converts it to and from Date.
    ''' </summary>
    Private fecha1 As String
    Private subcuenta1 As Integer
    Private contrapartida1 As String
    Private factura1 As Integer
    Private BaseIva1 As Double
    Private TipoIva1, TipoRecEq1 As Single
    Private Debe1 As Double
    Private Concepto1 As String
    Private Haber1 As Double
    ''' <summary>
    ''' Set by renumeracionAsientos to the entry number a line had before renumbering; UpdateAsiento
    ''' sends it with the other columns.
    ''' </summary>
    Private AsientoOriginal1 As Integer
    ''' <summary>
    ''' Free-text columns that their setters cap at 108 and 11 characters.
    ''' </summary>
    Private Campos12a26_1, Campos31a32_1 As String
    Private Documento1 As Integer
    ''' <summary>
    ''' Backing store for modificado. OnPropertyChanged writes it directly, so the automatic change
    ''' to modified raises no second notification.
    ''' </summary>
    Private modificado1 As DiarioMod

    ''' <summary>
    ''' Shared search key read by IsAsiento. Set it before passing IsAsiento as a predicate; being
    ''' shared, one value serves every caller at once.
    ''' </summary>
    Public Shared asientoToFind As Integer

    ''' <summary>
    ''' Writes this line according to modificado. With no connection given it opens its own from
    ''' u.sconncontajunfor("") and closes it. With a caller's connection it runs inside tr and
    ''' leaves the connection open. Returns 1 when an UPDATE or INSERT touches exactly one row, the
    ''' entry number asiento when a DELETE removes one row, and 0 otherwise, including for noChanges
    ''' and dontCreateNew. Database errors are rethrown as a plain Exception that carries the full
    ''' original text.
    ''' </summary>
    Public Function UpdateAsiento(ByVal u As CUsuario, Optional ByVal conn As OleDb.OleDbConnection = Nothing, Optional ByVal tr As OleDb.OleDbTransaction = Nothing) As Integer
        Dim conn1 As OleDbConnection = conn
        Dim updatedRows As Integer = 0

        Try
            ' connOpened is True only when this call owns the connection. It decides whether the
            ' command gets the caller's transaction and whether the connection is closed here.
            Dim connOpened As Boolean = False
            Dim rowsAffected As Integer
            If conn1 Is Nothing Then
                connOpened = True
                conn1 = New OleDbConnection(u.sconncontajunfor(""))
                conn1.Open()
            End If

            If modificado = DiarioMod.modified Then
                ' Every column except Empresa, Asiento and Partida is rewritten, so this path
                ' cannot move a line to another company or entry.
                Dim sqlUpdateDiario As String = _
                    "UPDATE [Diario] " & _
                    "SET " & _
                    "Fecha=?,Subcuenta=?,Contrapartida=?,Factura=?,BaseIva=?,TipoIva=?,TipoRecEq=?,Debe=?,Concepto=?,Haber=?,AsientoOriginal=?,Campos12a26=?,Campos31a32=?,Documento=? " & _
                    " WHERE Partida=?"
                Dim cmdUpdateDiario As New OleDbCommand(sqlUpdateDiario)
                ' On a caller's connection the command has to carry tr, because OleDb will not
                ' execute a command without the pending local transaction of its connection.
                If connOpened = False Then
                    cmdUpdateDiario = New OleDbCommand(sqlUpdateDiario, conn1, tr)
                End If

                ' OleDb parameters are positional. Their names are ignored, so the array order
                ' must follow the ? markers, with Partida last for the WHERE clause.
                Dim parsUpdateDiario(14) As OleDbParameter


                parsUpdateDiario(0) = New OleDbParameter("@Fecha", OleDbType.LongVarWChar)
                ' The date goes back as yyyyMMdd text, the same form the loaders read.
                parsUpdateDiario(0).Value = String.Format("{0:yyyyMMdd}", Me.fecha)

                parsUpdateDiario(1) = New OleDbParameter("@Subcuenta", OleDbType.Numeric)
                parsUpdateDiario(1).Value = Me.subcuenta

                parsUpdateDiario(2) = New OleDbParameter("@Contrapartida", OleDbType.LongVarWChar)
                ' o turns Nothing or DBNull into an empty string before the value reaches the text
                ' parameter.
                parsUpdateDiario(2).Value = o(Me.contrapartida)

                parsUpdateDiario(3) = New OleDbParameter("@Factura", OleDbType.Numeric)
                parsUpdateDiario(3).Value = Me.factura

                parsUpdateDiario(4) = New OleDbParameter("@BaseIva", OleDbType.Double)
                parsUpdateDiario(4).Value = Me.BaseIva

                parsUpdateDiario(5) = New OleDbParameter("@TipoIva", OleDbType.Single)
                parsUpdateDiario(5).Value = Me.TipoIva

                parsUpdateDiario(6) = New OleDbParameter("@TipoRecEq", OleDbType.Single)
                parsUpdateDiario(6).Value = Me.TipoRecEq

                parsUpdateDiario(7) = New OleDbParameter("@Debe", OleDbType.Double)
                parsUpdateDiario(7).Value = Me.Debe

                parsUpdateDiario(8) = New OleDbParameter("@Concepto", OleDbType.LongVarWChar)
                parsUpdateDiario(8).Value = o(Me.Concepto)

                parsUpdateDiario(9) = New OleDbParameter("@Haber", OleDbType.Double)
                parsUpdateDiario(9).Value = Me.Haber


                parsUpdateDiario(10) = New OleDbParameter("@AsientoOriginal", OleDbType.Numeric)
                parsUpdateDiario(10).Value = Me.AsientoOriginal

                parsUpdateDiario(11) = New OleDbParameter("@Campos12a26", OleDbType.LongVarWChar)
                parsUpdateDiario(11).Value = o(Me.Campos12a26)

                parsUpdateDiario(12) = New OleDbParameter("@Campos31a32", OleDbType.LongVarWChar)
                parsUpdateDiario(12).Value = o(Me.Campos31a32)

                parsUpdateDiario(13) = New OleDbParameter("@Documento", OleDbType.Numeric)
                ' Documento passes through n and so is sent as a Double.
                parsUpdateDiario(13).Value = n(Me.Documento)

                parsUpdateDiario(14) = New OleDbParameter("@Partida", OleDbType.Numeric)
                parsUpdateDiario(14).Value = Me.partida

                For i As Integer = 0 To parsUpdateDiario.Length - 1
                    cmdUpdateDiario.Parameters.Add(parsUpdateDiario(i))
                Next i
                ' Assigning Connection here matters in the own-connection case, where the command
                ' was built without one. For a caller's connection it is the same object.
                cmdUpdateDiario.Connection = conn1
                rowsAffected = cmdUpdateDiario.ExecuteNonQuery()
                If rowsAffected = 0 Then
                End If
                If connOpened Then
                    conn1.Close()
                End If
                ' Only an exact single-row result counts; a Partida that matches no row leaves the
                ' return value at 0.
                If rowsAffected = 1 Then
                    updatedRows += 1
                End If
            ElseIf modificado = DiarioMod.isNew Then
                ' The INSERT column list is the UPDATE list plus Empresa and Asiento, without
                ' Partida.
                Dim sqlCreateDiario As String = _
                    "INSERT INTO [Diario] " & _
                    " (Empresa,Asiento,Fecha,Subcuenta,Contrapartida,Factura,BaseIva,TipoIva,TipoRecEq,Debe,Concepto,Haber,AsientoOriginal,Campos12a26,Campos31a32,Documento) " & _
                    " VALUES (?,?,?,?,?, ?,?,?,?,?, ?,?,?,?,?, ?)"
                Dim cmdCreateDiario As New OleDbCommand(sqlCreateDiario)
                If connOpened = False Then
                    cmdCreateDiario = New OleDbCommand(sqlCreateDiario, conn1, tr)
                End If

                ' Sixteen parameters in column-list order: Empresa and Asiento first, then the
                ' same sequence the UPDATE uses.
                Dim parsCreateDiario(15) As OleDbParameter

                parsCreateDiario(0) = New OleDbParameter("@empresa", OleDbType.Numeric)
                parsCreateDiario(0).Value = Me.emp

                parsCreateDiario(1) = New OleDbParameter("@Asiento", OleDbType.Numeric)
                parsCreateDiario(1).Value = Me.asiento


                parsCreateDiario(2) = New OleDbParameter("@Fecha", OleDbType.LongVarWChar)
                parsCreateDiario(2).Value = String.Format("{0:yyyyMMdd}", Me.fecha)

                parsCreateDiario(3) = New OleDbParameter("@Subcuenta", OleDbType.Numeric)
                parsCreateDiario(3).Value = Me.subcuenta

                parsCreateDiario(4) = New OleDbParameter("@Contrapartida", OleDbType.LongVarWChar)
                parsCreateDiario(4).Value = o(Me.contrapartida)

                parsCreateDiario(5) = New OleDbParameter("@Factura", OleDbType.Numeric)
                parsCreateDiario(5).Value = Me.factura

                parsCreateDiario(6) = New OleDbParameter("@BaseIva", OleDbType.Double)
                parsCreateDiario(6).Value = Me.BaseIva

                parsCreateDiario(7) = New OleDbParameter("@TipoIva", OleDbType.Single)
                parsCreateDiario(7).Value = Me.TipoIva

                parsCreateDiario(8) = New OleDbParameter("@TipoRecEq", OleDbType.Single)
                parsCreateDiario(8).Value = Me.TipoRecEq

                parsCreateDiario(9) = New OleDbParameter("@Debe", OleDbType.Double)
                parsCreateDiario(9).Value = Me.Debe

                parsCreateDiario(10) = New OleDbParameter("@Concepto", OleDbType.LongVarWChar)
                parsCreateDiario(10).Value = o(Me.Concepto)

                parsCreateDiario(11) = New OleDbParameter("@Haber", OleDbType.Double)
                parsCreateDiario(11).Value = Me.Haber

                parsCreateDiario(12) = New OleDbParameter("@AsientoOriginal", OleDbType.Numeric)
                parsCreateDiario(12).Value = Me.AsientoOriginal

                parsCreateDiario(13) = New OleDbParameter("@Campos12a26", OleDbType.LongVarWChar)
                parsCreateDiario(13).Value = o(Me.Campos12a26)

                parsCreateDiario(14) = New OleDbParameter("@Campos31a32", OleDbType.LongVarWChar)
                parsCreateDiario(14).Value = o(Me.Campos31a32)

                parsCreateDiario(15) = New OleDbParameter("@Documento", OleDbType.Numeric)
                parsCreateDiario(15).Value = n(Me.Documento)

                For i As Integer = 0 To parsCreateDiario.Length - 1
                    cmdCreateDiario.Parameters.Add(parsCreateDiario(i))
                Next i
                cmdCreateDiario.Connection = conn1
                rowsAffected = cmdCreateDiario.ExecuteNonQuery()

                If connOpened Then
                    conn1.Close()
                End If

                If rowsAffected = 1 Then
                    updatedRows += 1
                End If
            ElseIf modificado = DiarioMod.delete Then
                ' Removes only the row with this Partida; the other lines of the same entry stay.
                Dim sqlDeleteDiario As String = "DELETE FROM Diario WHERE Partida=?;"
                Dim cmdDeleteDiario As New OleDb.OleDbCommand(sqlDeleteDiario)
                If connOpened = False Then
                    cmdDeleteDiario = New OleDb.OleDbCommand(sqlDeleteDiario, conn1, tr)
                End If

                Dim parsDeleteDiario(0) As OleDb.OleDbParameter

                parsDeleteDiario(0) = New OleDb.OleDbParameter("@Partida", OleDb.OleDbType.Numeric)
                parsDeleteDiario(0).Value = Me.partida

                For i As Integer = 0 To parsDeleteDiario.Length - 1
                    cmdDeleteDiario.Parameters.Add(parsDeleteDiario(i))
                Next i
                cmdDeleteDiario.Connection = conn1
                rowsAffected = cmdDeleteDiario.ExecuteNonQuery()
                If connOpened Then
                    conn1.Close()
                End If
                ' A successful delete returns the entry number instead of a count. When asiento is
                ' 0, that result equals the value returned when nothing happened.
                If rowsAffected = 1 Then
                    updatedRows = Me.asiento
                End If

            End If
        Catch ex As Exception
            ' The rethrow replaces the original exception type, so callers can only catch
            ' Exception and read its message text.
            Throw New Exception(ex.ToString)
        Finally
            ' Closes only a connection this call created; a connection passed in through conn is
            ' left open for the caller.
            If conn Is Nothing AndAlso conn1 IsNot Nothing Then conn1.Close()
        End Try

        Return updatedRows
    End Function
    ''' <summary>
    ''' Deletes every line of entry numAsiento in company empresa on its own connection, outside any
    ''' transaction, and returns how many rows were removed. The parameters are added Asiento then
    ''' Empresa, matching the order of the ? markers.
    ''' </summary>
    Public Shared Function DeleteAsiento( _
                            ByVal u As CUsuario _
                            , ByVal empresa As Integer _
                            , ByVal numAsiento As Integer _
                        ) As Integer
        Dim conn As OleDbConnection = Nothing
        Dim deletedRows As Integer = 0
        Try
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()

            Dim sqlDeleteDiario As String = "DELETE FROM Diario WHERE Asiento=? AND Empresa=?;"
            Dim cmdDeleteDiario As New OleDb.OleDbCommand(sqlDeleteDiario)

            Dim parsDeleteDiario(1) As OleDb.OleDbParameter

            parsDeleteDiario(0) = New OleDb.OleDbParameter("@Asiento", OleDb.OleDbType.Numeric)
            parsDeleteDiario(0).Value = numAsiento

            parsDeleteDiario(1) = New OleDb.OleDbParameter("@Empresa", OleDb.OleDbType.Numeric)
            parsDeleteDiario(1).Value = empresa

            For i As Integer = 0 To parsDeleteDiario.Length - 1
                cmdDeleteDiario.Parameters.Add(parsDeleteDiario(i))
            Next i
            cmdDeleteDiario.Connection = conn
            deletedRows = cmdDeleteDiario.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            If conn IsNot Nothing Then conn.Close()
        End Try

        Return deletedRows
    End Function

    ''' <summary>
    ''' With the constructor private, Create and the routines inside this class are the only places
    ''' that build instances.
    ''' </summary>
    Private Sub New()

    End Sub
    ''' <summary>
    ''' Builds a line by assigning each value through its property. The setters therefore apply
    ''' their truncation (Concepto to 25 characters, contrapartida to 12), and any value that
    ''' differs from the default raises PropertyChanged. Example: emp 3 differs from 0, so the first
    ''' assignment already moves the state from noChanges to modified. The loaders reset the state
    ''' afterwards; other callers must set it, for example to isNew, before UpdateAsiento. Partida,
    ''' Documento, AsientoOriginal and the two Campos fields keep their defaults.
    ''' </summary>
    Public Shared Function Create( _
                                ByVal emp As Integer _
                                , ByVal asiento As Integer _
                                , ByVal fecha As Date _
                                , ByVal subcuenta As Integer _
                                , ByVal contrapartida As String _
                                , ByVal factura As Integer _
                                , ByVal baseiva As Double _
                                , ByVal tipoIva As Single _
                                , ByVal tipoRecEq As Single _
                                , ByVal Debe As Double _
                                , ByVal Concepto As String _
                                , ByVal Haber As Double _
                        ) As CDiario
        Dim asi As New CDiario
        Try
            With asi
                .emp = emp
                .asiento = asiento
                .fecha = fecha
                .subcuenta = subcuenta
                .contrapartida = contrapartida
                .factura = factura
                .BaseIva = baseiva
                .TipoIva = tipoIva
                .TipoRecEq = tipoRecEq
                .Debe = Debe
                .Concepto = Concepto
                .Haber = Haber
            End With

            If (Debe * Haber) Then

            End If

        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try


        Return asi
    End Function
    ''' <summary>
    ''' Schedules removal. A line never stored (isNew) becomes dontCreateNew, so nothing is written
    ''' for it. dontCreateNew is kept as it is. Any other state, including noChanges and modified,
    ''' becomes delete.
    ''' </summary>
    Public Sub setToDelete()
        'Si es una entrada nueva no hay que crearla
        If modificado = DiarioMod.isNew Then
            modificado = DiarioMod.dontCreateNew
        ElseIf modificado <> DiarioMod.dontCreateNew Then
            modificado = DiarioMod.delete
        End If
    End Sub
    ''' <summary>
    ''' Sets the state directly. Assigning the current value raises no event, and by the rule in
    ''' OnPropertyChanged a new state is never overridden to modified.
    ''' </summary>
    Public Sub setModifState(ByVal estado As DiarioMod)
        modificado = estado
    End Sub
    ''' <summary>
    ''' Predicate-shaped test that compares a line's entry number with the shared asientoToFind.
    ''' Lines from different companies that carry the same entry number all match.
    ''' </summary>
    Public Shared Function IsAsiento(ByVal asiento As CDiario) As Boolean
        Return asientoToFind = asiento.asiento
    End Function
    ''' <summary>
    ''' Fixed en-US culture, so numbers parse and print with a dot as the decimal separator whatever
    ''' the machine's settings are. num and importarDiarios rely on it.
    ''' </summary>
    Public Shared us As New System.Globalization.CultureInfo("en-US")

    ''' <summary>
    ''' Loads every line whose company, date and entry number fall inside the inclusive ranges
    ''' given. desdeFecha and hastaFecha are compared as text, so they must be yyyyMMdd strings like
    ''' the stored column, whose text order matches date order. Each row becomes a CDiario in
    ''' noChanges state inside a BindingList, so later edits are tracked for UpdateAsiento. An empty
    ''' result gives an empty list.
    ''' </summary>
    Public Shared Function getAsientos( _
                        ByVal u As CUsuario _
                        , ByVal desdeEmp As Integer _
                        , ByVal hastaEmp As Integer _
                        , ByVal desdeFecha As String _
                        , ByVal hastaFecha As String _
                        , ByVal desdeAsiento As Integer _
                        , ByVal hastaAsiento As Integer _
                    ) As ComponentModel.BindingList(Of CDiario)

        Dim conn As OleDbConnection = Nothing
        Dim listDiarios As New ComponentModel.BindingList(Of CDiario)
        Try
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()

            Dim dataAdapter As New OleDbDataAdapter
            Dim dbSelectCommand1 As String
            dbSelectCommand1 = "SELECT * FROM Diario WHERE  "
            dbSelectCommand1 &= " empresa>=? AND empresa<=? AND fecha>=? AND fecha<=? AND asiento>=? AND asiento<=?;"
            Dim cmdDiario As New OleDbCommand(dbSelectCommand1, conn)
            ' Six positional parameters, a low and a high bound for each of the three ranges, in
            ' the order of the ? markers.
            Dim parsDiario(5) As OleDbParameter

            parsDiario(0) = New OleDbParameter("@empresa", OleDbType.Numeric)
            parsDiario(0).Value = desdeEmp

            parsDiario(1) = New OleDbParameter("@empresa", OleDbType.Numeric)
            parsDiario(1).Value = hastaEmp

            parsDiario(2) = New OleDbParameter("@fecha", OleDbType.LongVarWChar)
            parsDiario(2).Value = desdeFecha

            parsDiario(3) = New OleDbParameter("@fecha", OleDbType.LongVarWChar)
            parsDiario(3).Value = hastaFecha

            parsDiario(4) = New OleDbParameter("@asiento", OleDbType.Numeric)
            parsDiario(4).Value = desdeAsiento

            parsDiario(5) = New OleDbParameter("@asiento", OleDbType.Numeric)
            parsDiario(5).Value = hastaAsiento

            For i As Integer = 0 To parsDiario.Length - 1
                cmdDiario.Parameters.Add(parsDiario(i))
            Next i

            dataAdapter.SelectCommand = cmdDiario
            Dim dataset As New DataSet()

            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                Throw New Exception(ex.ToString)
            Finally
                dataAdapter.Dispose()
            End Try

            ' With no table in the result the list stays empty and is returned as is.
            If dataset.Tables.Count = 0 Then
            Else
                For i As Integer = 0 To dataset.Tables(0).Rows.Count - 1
                    Dim tempRow As DataRow

                    tempRow = dataset.Tables(0).Rows(i)
                    Dim fechaString As String
                    fechaString = tempRow("Fecha")
                    ' Short date text is replaced by a placeholder whose month digits are 00. The
                    ' parse below then fails and the default date stays.
                    If fechaString Is DBNull.Value OrElse fechaString.Length < 6 Then fechaString = "19000000"
                    Dim ano As Integer
                    Dim mes As Integer
                    Dim dia As Integer
                    Dim fecha As New Date(1900, 1, 1)
                    Try
                        ' Fixed slices of yyyyMMdd: characters 1 to 4 are the year, 5 to 6 the
                        ' month, 7 to 8 the day. A parse or range error is swallowed and leaves
                        ' the default date.
                        ano = Integer.Parse(Mid(fechaString, 1, 4))
                        mes = Integer.Parse(Mid(fechaString, 5, 2))
                        dia = Integer.Parse(Mid(fechaString, 7, 2))
                        fecha = New Date(ano, mes, dia)
                    Catch ex As Exception

                    End Try


                    ' Numeric columns go through n and text columns through o, so DBNull becomes 0
                    ' or an empty string. Empresa, Asiento and Subcuenta are passed without that
                    ' conversion.
                    Dim diario As CDiario = _
                        CDiario.Create(tempRow("Empresa"), _
                            tempRow("Asiento"), _
                            fecha, _
                            tempRow("Subcuenta"), _
                            o(tempRow("Contrapartida")), _
                            n(tempRow("Factura")), _
                            n(tempRow("BaseIva")), _
                            n(tempRow("TipoIva")), _
                            n(tempRow("tipoRecEq")), _
                            n(tempRow("Debe")), _
                            o(tempRow("Concepto")), _
                            n(tempRow("Haber")))
                    diario.partida = tempRow("Partida")
                    diario.Documento = n(tempRow("Documento"))
                    ' Create's setters, and the two assignments above, have already marked the
                    ' object modified. Resetting the state last makes a freshly loaded line clean.
                    diario.modificado = DiarioMod.noChanges

                    listDiarios.Add(diario)
                Next i
            End If
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            Try
                ' Close is wrapped because conn is still Nothing when the connection could not be
                ' created.
                conn.Close()
            Catch ex2 As Exception

            End Try
        End Try

        Return listDiarios
    End Function
    ''' <summary>
    ''' Returns one page of up to 50 ledger lines joined with Subcuentas. Lines are filtered by
    ''' date, subaccount, amount, document, invoice and optional text, and ordered by subaccount,
    ''' date and entry. desdePartida is the zero-based row index in the full result where the page
    ''' starts. When rows exist, regsHallados receives the total row count and ultReg the number of
    ''' lines in the page. e1 returns the SQL with the parameter values written in, plus a note when
    ''' nothing was found, and the same text prefixes any exception message.
    ''' </summary>
    Public Shared Function getSelectMayor1( _
                                ByVal u As CUsuario _
                                , ByVal desdeFecha As Date _
                                , ByVal hastaFecha As Date _
                                , ByVal desdeSubCta As Integer _
                                , ByVal hastaSubCta As Integer _
                                , ByVal desdeDEBE As Double _
                                , ByVal DesdeHABER As Double _
                                , ByVal HastaDEBE As Double _
                                , ByVal HastaHABER As Double _
                                , ByVal desdeDcto As Integer _
                                , ByVal hastaDcto As Integer _
                                , ByVal desdeFra As Integer _
                                , ByVal hastaFra As Integer _
                                , ByVal sConcepto As String _
                                , ByVal sTitulo As String _
                                , ByVal bASC As Boolean _
                                , ByRef desdePartida As Integer _
                                , ByRef ultReg As Integer _
                                , ByRef regsHallados As Integer _
                                , ByRef e1 As String _
                                , ByVal comodin As String _
                    ) As ComponentModel.BindingList(Of CDiario)

        Dim conn As OleDbConnection = Nothing
        Dim listDiarios As New ComponentModel.BindingList(Of CDiario)
        e1 = ""
        Try
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()

            ' The adapter is disposed after the fill; the connection is closed separately in the
            ' outer Finally.
            Dim dataAdapter As New OleDbDataAdapter

            ' A line passes the amount test when either its debit or its credit lies in its own
            ' range, so a zero on one side can still match through the other side.
            e1 = "SELECT * FROM [diario],Subcuentas " & _
                  " WHERE Fecha>=? AND Fecha<=? " & _
                  " AND diario.Subcuenta>=? AND diario.Subcuenta<=? " & _
                  " AND ((debe>=? AND debe<=?) OR (haber>=? AND haber<=?)) " & _
                  " AND factura>=? AND factura<=? "
            ' Document bounds apply only when desdeDcto is positive. Otherwise both their markers
            ' and their parameters are left out.
            If desdeDcto > 0 Then
                e1 &= " AND diario.documento>=? AND diario.documento<=? "
            End If
            ' Len of a non-empty string is non-zero and counts as True, so an empty sConcepto adds
            ' no filter. LCASE on the column pairs with the LCase applied to the pattern to give a
            ' case-insensitive match.
            If Len(sConcepto) Then
                e1 &= " AND LCASE(concepto) LIKE ? "
            End If
            If Len(sTitulo) Then
                e1 &= " AND LCASE(titulo) LIKE ? "
            End If
            ' Join condition between the two tables. Both carry a Subcuenta column, hence the
            ' qualified names throughout.
            e1 &= " AND diario.Subcuenta=Subcuentas.Subcuenta "

            e1 &= " ORDER BY Diario.Subcuenta,Fecha,Asiento "
            ' The direction word is appended after Asiento, so under SQL ordering rules it governs
            ' only that last sort key; subaccount and date stay ascending.
            If bASC Then
                e1 &= " ASC"
            Else
                e1 &= " DESC"
            End If

            Dim cmdDiario As New OleDbCommand(e1, conn)
            ' The ten fixed parameters in marker order. The optional groups are added after them,
            ' in the same order their clauses were appended to the text.
            Dim parsDiario(9) As OleDbParameter

            parsDiario(0) = New OleDbParameter("@fecha", OleDbType.LongVarWChar)
            ' Dates are sent as yyyyMMdd text to match the stored column, so comparing the text
            ' follows date order.
            parsDiario(0).Value = String.Format("{0:yyyyMMdd}", desdeFecha)

            parsDiario(1) = New OleDbParameter("@fecha", OleDbType.LongVarWChar)
            parsDiario(1).Value = String.Format("{0:yyyyMMdd}", hastaFecha)

            parsDiario(2) = New OleDbParameter("@diario.subcuenta", OleDbType.Numeric)
            parsDiario(2).Value = CLng(desdeSubCta)

            parsDiario(3) = New OleDbParameter("@diario.subcuenta", OleDbType.Numeric)
            parsDiario(3).Value = CLng(hastaSubCta)

            parsDiario(4) = New OleDbParameter("@debe", OleDbType.Double)
            parsDiario(4).Value = desdeDEBE

            parsDiario(5) = New OleDbParameter("@debe", OleDbType.Double)
            parsDiario(5).Value = HastaDEBE


            parsDiario(6) = New OleDbParameter("@haber", OleDbType.Double)
            parsDiario(6).Value = DesdeHABER

            parsDiario(7) = New OleDbParameter("@haber", OleDbType.Double)
            parsDiario(7).Value = HastaHABER


            parsDiario(8) = New OleDbParameter("@factura", OleDbType.Numeric)
            parsDiario(8).Value = CLng(desdeFra)

            parsDiario(9) = New OleDbParameter("@factura", OleDbType.Numeric)
            parsDiario(9).Value = CLng(hastaFra)

            ' The optional parameter groups are built in every case but added to the command only
            ' when their clause was appended.
            Dim parsDcto(1) As OleDbParameter
            parsDcto(0) = New OleDbParameter("@documento", OleDbType.Numeric)
            parsDcto(0).Value = desdeDcto

            parsDcto(1) = New OleDbParameter("@documento", OleDbType.Numeric)
            parsDcto(1).Value = hastaDcto

            Dim parsConcepto(0) As OleDbParameter
            parsConcepto(0) = New OleDbParameter("@concepto", OleDbType.LongVarWChar)
            ' comodin wraps the search text on both sides and the result is lowercased. For
            ' example, with comodin "%" and sConcepto "Caja" the pattern becomes "%caja%".
            parsConcepto(0).Value = LCase(String.Concat(comodin, sConcepto, comodin))

            Dim parsTitulo(0) As OleDbParameter
            parsTitulo(0) = New OleDbParameter("@titulo", OleDbType.LongVarWChar)
            parsTitulo(0).Value = LCase(String.Concat(comodin, sTitulo, comodin))


            For i As Integer = 0 To parsDiario.Length - 1
                cmdDiario.Parameters.Add(parsDiario(i))
                ' Each value replaces only the first remaining ?, which turns e1 into a readable
                ' copy of the query for messages. The command itself still runs with the
                ' parameters.
                e1 = Replace(e1, "?", parsDiario(i).Value, , 1)
            Next i

            If desdeDcto > 0 Then
                For i As Integer = 0 To parsDcto.Length - 1
                    cmdDiario.Parameters.Add(parsDcto(i))
                    e1 = Replace(e1, "?", parsDcto(i).Value, , 1)
                Next i
            End If

            If Len(sConcepto) Then
                For i As Integer = 0 To parsConcepto.Length - 1
                    cmdDiario.Parameters.Add(parsConcepto(i))
                    e1 = Replace(e1, "?", parsConcepto(i).Value, , 1)
                Next i
            End If

            If Len(sTitulo) Then
                For i As Integer = 0 To parsTitulo.Length - 1
                    cmdDiario.Parameters.Add(parsTitulo(i))
                    e1 = Replace(e1, "?", parsTitulo(i).Value, , 1)
                Next i
            End If
            dataAdapter.SelectCommand = cmdDiario
            Dim dataset As New DataSet()

            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                Throw New Exception(String.Concat(e1, " ", ex.ToString))
            Finally
                dataAdapter.Dispose()
            End Try

            If dataset.Tables.Count = 0 Then
                e1 &= " NO HAY TABLA"
            Else
                If dataset.Tables(0).Rows.Count = 0 Then
                    e1 &= " HAY TABLA, PERO NO HAY FILAS."
                Else
                    ' Reference subaccount for the page: the first row's value when ascending, the
                    ' last row's when descending. Rows whose subaccount is below it are skipped
                    ' and do not count toward the 50.
                    Dim subcuentaFila0 As Integer
                    subcuentaFila0 = dataset.Tables(0).Rows(0).Item("Diario.Subcuenta")
                    If bASC = False Then
                        subcuentaFila0 = dataset.Tables(0).Rows(dataset.Tables(0).Rows.Count - 1).Item("Diario.Subcuenta")
                    End If
                    Dim regsTraidos As Integer = 0
                    ' The total counts every row the query found, not just the rows placed in the
                    ' page.
                    regsHallados = dataset.Tables(0).Rows.Count
                    ' Starts at the caller's row index, and an index past the last row gives an
                    ' empty page. With desdePartida 0 the loop takes rows 0 to 49 at most; a
                    ' following call with 50 would continue at the fifty-first row.
                    For i As Integer = desdePartida To dataset.Tables(0).Rows.Count - 1
                        Dim tempRow As DataRow
                        Dim subcuentaFila As Integer

                        tempRow = dataset.Tables(0).Rows(i)
                        subcuentaFila = tempRow("Diario.Subcuenta")
                        If subcuentaFila0 <= subcuentaFila Then
                            Dim fechaString As String
                            fechaString = tempRow("Fecha")
                            ' Same placeholder handling as in getAsientos: a short date ends with
                            ' the default date.
                            If fechaString Is DBNull.Value OrElse fechaString.Length < 6 Then fechaString = "19000000"
                            Dim ano As Integer
                            Dim mes As Integer
                            Dim dia As Integer
                            Dim fecha As New Date(1900, 1, 1)
                            Try
                                ano = Integer.Parse(Mid(fechaString, 1, 4))
                                mes = Integer.Parse(Mid(fechaString, 5, 2))
                                dia = Integer.Parse(Mid(fechaString, 7, 2))
                                fecha = New Date(ano, mes, dia)
                            Catch ex As Exception

                            End Try

                            Dim diario As CDiario = _
                                CDiario.Create(tempRow("Empresa"), _
                                    tempRow("Asiento"), _
                                    fecha, _
                                    tempRow("Diario.Subcuenta"), _
                                    o(tempRow("Contrapartida")), _
                                    n(tempRow("Factura")), _
                                    n(tempRow("BaseIva")), _
                                    n(tempRow("TipoIva")), _
                                    n(tempRow("tipoRecEq")), _
                                    n(tempRow("Debe")), _
                                    o(tempRow("Concepto")), _
                                    n(tempRow("Haber")))
                            diario.partida = tempRow("Partida")
                            ' Subcuenta and Documento are read under their Diario-qualified names,
                            ' which is how the joined result holds them.
                            diario.Documento = n(tempRow("Diario.Documento"))
                            diario.modificado = DiarioMod.noChanges

                            listDiarios.Add(diario)
                            regsTraidos = regsTraidos + 1
                            ' The page size of 50 counts only rows that passed the subaccount
                            ' test.
                            If regsTraidos >= 50 Then
                                Exit For
                            End If
                        End If
                    Next i
                    ultReg = regsTraidos
                End If
            End If
        Catch ex As Exception
            Throw New Exception(String.Concat(e1, " ", ex.ToString))
        Finally
            Try
                conn.Close()
            Catch ex2 As Exception

            End Try
        End Try

        Return listDiarios
    End Function


    ''' <summary>
    ''' Highest entry number used by company emp, or 0 when the company has no lines, because MAX
    ''' over no rows yields DBNull.
    ''' </summary>
    Public Shared Function getUltAsiento(ByVal u As CUsuario, ByVal emp As Integer) As Integer
        Dim conn As OleDbConnection = Nothing
        Dim ultAsiento As Integer = 0
        Try
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()

            Dim dataAdapter As New OleDbDataAdapter
            Dim dbSelectCommand1 As String
            dbSelectCommand1 = "SELECT MAX(asiento) FROM Diario WHERE  "
            dbSelectCommand1 &= " empresa=?  ;"
            Dim cmdDiario As New OleDbCommand(dbSelectCommand1, conn)
            Dim parsDiario(0) As OleDbParameter

            parsDiario(0) = New OleDbParameter("@empresa", OleDbType.Numeric)
            parsDiario(0).Value = emp

            For i As Integer = 0 To parsDiario.Length - 1
                cmdDiario.Parameters.Add(parsDiario(i))
            Next i

            dataAdapter.SelectCommand = cmdDiario
            Dim dataset As New DataSet()

            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                Throw New Exception(ex.ToString)
            Finally
                dataAdapter.Dispose()
            End Try

            If dataset.Tables.Count = 0 Then
            Else
                ' Rows.Count is used as a Boolean here: any non-zero count is True.
                If dataset.Tables(0).Rows.Count Then
                    If dataset.Tables(0).Rows(0).Item(0) Is DBNull.Value Then
                    Else
                        ultAsiento = dataset.Tables(0).Rows(0).Item(0)
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            Try
                conn.Close()
            Catch ex2 As Exception

            End Try
        End Try

        Return ultAsiento
    End Function
    ''' <summary>
    ''' Highest invoice number among company emp's lines in one of two subaccount ranges: 4720000 to
    ''' 4729999 when bDelIvaSoportado is True, 4770000 to 4779999 otherwise. Returns 0 when no line
    ''' qualifies.
    ''' </summary>
    Public Shared Function getUltimaFactura(ByVal u As CUsuario, ByVal emp As Integer, ByVal bDelIvaSoportado As Boolean) As Integer
        Dim conn As OleDbConnection = Nothing
        Dim ultimaFactura As Integer = 0
        Try
            Dim dbSelectCommand1 As String
            dbSelectCommand1 = "SELECT MAX(Factura) "
            dbSelectCommand1 &= " FROM Diario WHERE Empresa=?"
            dbSelectCommand1 &= " AND Subcuenta>=@1 AND Subcuenta<=@2;"
            ' The range bounds are written into the text before the command is built, so Empresa
            ' is the only positional parameter.
            If bDelIvaSoportado Then
                dbSelectCommand1 = Replace(dbSelectCommand1, "@1", "4720000")
                dbSelectCommand1 = Replace(dbSelectCommand1, "@2", "4729999")
            Else
                dbSelectCommand1 = Replace(dbSelectCommand1, "@1", "4770000")
                dbSelectCommand1 = Replace(dbSelectCommand1, "@2", "4779999")
            End If

            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()

            'Obtenemos la última factura de este tipo (Emitidas 4770000 4779999 <> Recibidas 4720000 4729999)
            Dim dataAdapter As New OleDbDataAdapter

            Dim cmdDiario As New OleDbCommand(dbSelectCommand1, conn)
            Dim parsDiario(0) As OleDbParameter

            parsDiario(0) = New OleDbParameter("@empresa", OleDbType.Numeric)
            parsDiario(0).Value = emp

            For i As Integer = 0 To parsDiario.Length - 1
                cmdDiario.Parameters.Add(parsDiario(i))
            Next i

            dataAdapter.SelectCommand = cmdDiario
            Dim dataset As New DataSet()

            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                Throw New Exception(ex.ToString)
            Finally
                dataAdapter.Dispose()
            End Try

            If dataset.Tables.Count = 0 Then
            Else
                If dataset.Tables(0).Rows.Count Then
                    If dataset.Tables(0).Rows(0).Item(0) Is DBNull.Value Then
                    Else
                        ultimaFactura = dataset.Tables(0).Rows(0).Item(0)
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            Try
                conn.Close()
            Catch ex2 As Exception

            End Try
        End Try

        Return ultimaFactura
    End Function
    ''' <summary>
    ''' Converts a database value to Double, giving 0 for DBNull. Any other value goes through CDbl,
    ''' which turns Nothing into 0 and throws for text that is not a number.
    ''' </summary>
    Public Shared Function n(ByVal value As Object) As Double
        Try
            If value Is DBNull.Value Then Return 0
        Catch ex As Exception
        End Try
        Return CDbl(value)
    End Function
    ''' <summary>
    ''' Converts a database value to String, giving an empty string for DBNull and for Nothing and
    ''' using CStr otherwise.
    ''' </summary>
    Public Shared Function o(ByVal value As Object) As String
        If value Is DBNull.Value Then Return ""
        If value Is Nothing Then Return ""
        Return CStr(value)
    End Function
    ''' <summary>
    ''' Raised by OnPropertyChanged after a setter stores a different value. A BindingList holding
    ''' these objects relays it to bound controls.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Like every property here, the setter ignores a value equal to the current one. A real change
    ''' is announced and, except for modificado, marks a clean line as modified.
    ''' </summary>
    Public Property partida() As Integer
        Get
            Return partida1
        End Get
        Set(ByVal value As Integer)
            If value <> partida1 Then
                partida1 = value
                OnPropertyChanged("Partida")

            End If
        End Set
    End Property
    ''' <summary>
    ''' Company number; it is written only by INSERT, because UPDATE leaves Empresa unchanged.
    ''' </summary>
    Public Property emp() As Integer
        Get
            Return emp1
        End Get
        Set(ByVal value As Integer)
            If value <> Me.emp1 Then
                Me.emp1 = value
                OnPropertyChanged("emp")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Entry number shared by all lines of one entry. IsAsiento and the delete result of
    ''' UpdateAsiento both use it.
    ''' </summary>
    Public Property asiento() As Integer
        Get
            Return asiento1
        End Get
        Set(ByVal value As Integer)
            If value <> Me.asiento1 Then
                Me.asiento1 = value
                OnPropertyChanged("asiento")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Subaccount number; getUltimaFactura and renumeracionFras select lines by ranges of this
    ''' value.
    ''' </summary>
    Public Property subcuenta() As Integer
        Get
            Return subcuenta1
        End Get
        Set(ByVal value As Integer)
            If value <> Me.subcuenta1 Then
                Me.subcuenta1 = value
                OnPropertyChanged("subcuenta")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Values longer than 25 characters are cut to the first 25 before the comparison. The label
    ''' the closing routine writes, "Asiento de Regularización", is exactly 25 characters long and
    ''' fits. Len accepts Nothing, so Nothing passes the length test.
    ''' </summary>
    Public Property Concepto() As String
        Get
            Return Concepto1
        End Get
        Set(ByVal value As String)
            If Len(value) > 25 Then value = value.Substring(0, 25)
            If value <> Me.Concepto1 Then
                Me.Concepto1 = value
                OnPropertyChanged("Concepto")
            End If
        End Set
    End Property
    Public Property Debe() As Double
        Get
            Return Debe1
        End Get
        Set(ByVal value As Double)
            If value <> Me.Debe1 Then
                Me.Debe1 = value
                OnPropertyChanged("Debe")
            End If
        End Set
    End Property
    Public Property Haber() As Double
        Get
            Return Haber1
        End Get
        Set(ByVal value As Double)
            If value <> Me.Haber1 Then
                Me.Haber1 = value
                OnPropertyChanged("Haber")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stored as Integer here but sent to the database through n as a Double.
    ''' </summary>
    Public Property Documento() As Integer
        Get
            Return Documento1
        End Get
        Set(ByVal value As Integer)
            If value <> Me.Documento1 Then
                Documento1 = value
                OnPropertyChanged("Documento")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Invoice number; renumeracionFras rewrites it in the table and getUltimaFactura reads its
    ''' maximum.
    ''' </summary>
    Public Property factura() As Integer
        Get
            Return factura1
        End Get
        Set(ByVal value As Integer)
            If value <> Me.factura1 Then
                Me.factura1 = value
                OnPropertyChanged("factura")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Equality test on Double: only an exactly equal value counts as unchanged.
    ''' </summary>
    Public Property BaseIva() As Double
        Get
            Return BaseIva1
        End Get
        Set(ByVal value As Double)
            If value <> Me.BaseIva1 Then
                Me.BaseIva1 = value
                OnPropertyChanged("BaseIva")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Single-precision value. UpdateAsiento sends it with OleDbType.Single.
    ''' </summary>
    Public Property TipoIva() As Single
        Get
            Return TipoIva1
        End Get
        Set(ByVal value As Single)
            If value <> Me.TipoIva1 Then
                Me.TipoIva1 = value
                OnPropertyChanged("TipoIva")
            End If
        End Set
    End Property
    Public Property TipoRecEq() As Single
        Get
            Return TipoRecEq1
        End Get
        Set(ByVal value As Single)
            If value <> Me.TipoRecEq1 Then
                Me.TipoRecEq1 = value
                OnPropertyChanged("TipoRecEq")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Cut to 12 characters. Len and the VB string comparison both treat Nothing as an empty
    ''' string, so setting "" on a new object raises no change.
    ''' </summary>
    Public Property contrapartida() As String
        Get
            Return contrapartida1
        End Get
        Set(ByVal value As String)
            If Len(value) > 12 Then value = value.Substring(0, 12)
            If value <> Me.contrapartida1 Then
                Me.contrapartida1 = value
                OnPropertyChanged("contrapartida")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Exposes the yyyyMMdd text as a Date. The getter rebuilds the Date from three fixed slices
    ''' and throws if the stored text is not a valid eight-digit date. The setter formats the value
    ''' back, dropping any time of day, so two values on the same day count as equal and raise
    ''' nothing.
    ''' </summary>
    Public Property fecha() As Date
        Get
            Dim a1, m1, d1 As Integer
            a1 = Integer.Parse(Mid(Me.fecha1, 1, 4))
            m1 = Integer.Parse(Mid(Me.fecha1, 5, 2))
            d1 = Integer.Parse(Mid(Me.fecha1, 7, 2))
            Return New Date(a1, m1, d1)
        End Get
        Set(ByVal value As Date)
            Dim s1 As String
            s1 = String.Format("{0:yyyyMMdd}", value)
            If s1 <> Me.fecha1 Then
                Me.fecha1 = s1
                OnPropertyChanged("fecha")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting this through the property marks the line modified like any other field.
    ''' </summary>
    Public Property AsientoOriginal() As Integer
        Get
            Return AsientoOriginal1
        End Get
        Set(ByVal value As Integer)
            If value <> Me.AsientoOriginal1 Then
                Me.AsientoOriginal1 = value
                OnPropertyChanged("AsientoOriginal")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Capped at 108 characters. The setter reads value.Length, so the caller must pass a string,
    ''' not Nothing.
    ''' </summary>
    Public Property Campos12a26() As String
        Get
            Return Campos12a26_1
        End Get
        Set(ByVal value As String)
            If value.Length > 108 Then value = value.Substring(0, 108)
            If value <> Me.Campos12a26_1 Then
                Me.Campos12a26_1 = value
                OnPropertyChanged("Campos12a26")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Capped at 11 characters, with the same requirement that the value is not Nothing.
    ''' </summary>
    Public Property Campos31a32() As String
        Get
            Return Campos31a32_1
        End Get
        Set(ByVal value As String)
            If value.Length > 11 Then value = value.Substring(0, 11)
            If value <> Me.Campos31a32_1 Then
                Me.Campos31a32_1 = value
                OnPropertyChanged("Campos31a32")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Edit state read by UpdateAsiento and setToDelete. Changing it raises
    ''' PropertyChanged("modificado"), which by the rule in OnPropertyChanged never alters the state
    ''' again.
    ''' </summary>
    Public Property modificado() As DiarioMod
        Get
            Return modificado1
        End Get
        Set(ByVal value As DiarioMod)
            If value <> Me.modificado1 Then
                Me.modificado1 = value
                OnPropertyChanged("modificado")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Central notification point. Any change other than to modificado turns noChanges into
    ''' modified, writing the backing field so that no extra event fires. isNew, delete and
    ''' dontCreateNew are kept, so editing a new line still leads to an INSERT. Example: a loaded
    ''' line at noChanges whose Debe is set to 100 becomes modified, and its next UpdateAsiento
    ''' issues an UPDATE.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propName As String)
        If propName <> "modificado" Then
            If Me.modificado1 = DiarioMod.noChanges Then Me.modificado1 = DiarioMod.modified
        End If
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
    ''' <summary>
    ''' DBNull becomes an empty string; anything else goes through CStr.
    ''' </summary>
    Public Shared Function pre(ByVal e1 As Object) As String
        If e1 Is DBNull.Value Then e1 = ""
        Return CStr(e1)
    End Function
    ''' <summary>
    ''' Wraps a value in single quotes so it can be spliced into SQL text as a literal; DBNull gives
    ''' ''. The closing routine uses it for dates and for concept text.
    ''' </summary>
    Public Shared Function Apostrofe(ByVal e1 As Object) As String
        If e1 Is DBNull.Value Then e1 = ""
        e1 = "'" + e1 + "'"
        Return CStr(e1)
    End Function
    ''' <summary>
    ''' Renders a value as number text with a dot decimal separator, both for SQL text and for the
    ''' en-US parsing in the import. DBNull and empty input give "0". CDbl is tried first; if it
    ''' fails, the text is parsed with en-US rules, which throws for text that is not a number.
    ''' Example: num(21.5) gives "21.5" even where the current culture writes 21,5.
    ''' </summary>
    Public Shared Function num(ByVal e1 As Object) As String
        If e1 Is DBNull.Value Then Return "0"
        Dim sPar As String
        If Len(CStr(e1)) > 0 Then
            Try
                sPar = CDbl(e1).ToString(us)
            Catch ex As Exception
                sPar = Double.Parse(CStr(e1), us).ToString(us)
            End Try
        Else
            Return "0"
        End If
        Return sPar
    End Function
    ''' <summary>
    ''' Imports fixed-width text lines into company numEmp inside one transaction and returns how
    ''' many lines were written. Each line's entry number is its first field plus ultAsiento, so
    ''' imported entries follow the existing ones. moneda selects which amount fields are read. A
    ''' failing line rolls everything back, puts a lettered code and the one-based line number in
    ''' sErr, and returns. Unexpected exceptions set code (D) and are rethrown instead of returning
    ''' a value.
    ''' </summary>
    Public Shared Function importarDiarios( _
                    ByVal u As CUsuario _
                    , ByVal fromFile() As String _
                    , ByVal ultAsiento As Integer _
                    , ByVal moneda As String _
                    , ByVal numEmp As Integer _
                    , ByRef sErr As String _
            ) As Integer
        Dim sEmp As String
        Dim emp As Integer
        sEmp = numEmp.ToString
        Try
            ' emp is numEmp after a round trip through text. A failing parse returns 0 before
            ' anything is touched.
            emp = Integer.Parse(sEmp)
        Catch ex As Exception
            Return 0
        End Try
        ' Keeps the caller's starting offset, because ultAsiento is overwritten for each line
        ' below.
        Dim asiento1 As Integer
        asiento1 = ultAsiento
        sErr = ""

        ' Width in characters of each of the 32 fixed fields of an input line, in order.
        Dim tamCampos() As Integer = {6, 8, 12, 12, 16, 25, 16, 8, 16, 5, 5, 10, 3, 6, 1, 6, 1, 6, 16, 16, 16, 1, 1, 4, 5, 16, 1, 16, 16, 16, 1, 10}
        ' tamAcumFields(k) is the zero-based start offset of field k, the sum of all earlier
        ' widths: 0, 6, 14, 26, 38 and so on. The extra last slot holds the full record length of
        ' 297.
        Dim tamAcumFields(tamCampos.Length) As Integer
        Dim vFields(tamCampos.Length) As String
        Dim values() As String
        Dim i As Integer
        tamAcumFields(0) = 0
        For i = 0 To tamCampos.Length - 1
            tamAcumFields(i + 1) = tamCampos(i)
            ' The i <> 0 test only skips adding tamAcumFields(0), which is 0 anyway.
            If i <> 0 Then
                tamAcumFields(i + 1) += tamAcumFields(i)
            End If
        Next i

        Dim conn As OleDbConnection = Nothing

        Dim trans As OleDbTransaction = Nothing
        Dim updatedRows As Integer = 0

        Try
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()
            ' All lines share this transaction, so a failure on any line undoes every earlier
            ' insert of the run.
            trans = conn.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
            Dim linea As String
            ' Lines are handled in file order, and the one-based line number appears in every
            ' error message.
            For j As Integer = 0 To fromFile.Length - 1
                linea = fromFile(j)

                For i = 0 To tamCampos.Length - 1
                    ' Mid with a start past the end of a short line returns an empty string, so
                    ' missing trailing fields come out blank instead of failing. Example: field 2
                    ' is read from characters 15 to 26.
                    vFields(i) = Trim(Mid(linea, tamAcumFields(i) + 1, tamCampos(i)))
                Next i

                ' Entry number = first field + offset. With field "3" and an offset of 120, the
                ' line lands in entry 123. Integer.Parse throws on a blank first field, which ends
                ' in the (D) path.
                ultAsiento = Integer.Parse(vFields(0)) + asiento1
                ' A moneda containing "peseta" in any case reads debit, credit and tax base from
                ' fields 4, 6 and 8. Any other currency reads them from fields 27, 28 and 29. All
                ' other positions are the same.
                If InStr(LCase(moneda), "peseta") Then
                    ' The array order is fixed: Empresa, Asiento, Fecha, Subcuenta, Contrapartida,
                    ' Factura, BaseIva, TipoIva, TipoRecEq, Debe, Concepto, Haber, Documento.
                    ' values is read by these indices below.
                    values = New String() {emp.ToString, ultAsiento.ToString, pre(vFields(1)), num(vFields(2)), pre(vFields(3)), num(vFields(7)), num(vFields(8)), num(vFields(9)), num(vFields(10)), num(vFields(4)), pre(vFields(5)), num(vFields(6)), num(vFields(11))}
                Else
                    values = New String() {emp.ToString, ultAsiento.ToString, pre(vFields(1)), num(vFields(2)), pre(vFields(3)), num(vFields(7)), num(vFields(29)), num(vFields(9)), num(vFields(10)), num(vFields(27)), pre(vFields(5)), num(vFields(28)), num(vFields(11))}
                End If
                ' A new CDiario starts at noChanges. Each assignment below goes through the
                ' property setters, so truncation applies, and the state is set to isNew
                ' explicitly before writing.
                Dim d As New CDiario
                Dim bOk As Boolean = True
                ' TryParse writes into the properties ByRef, and VB copies each result back
                ' through the setter after the call. bOk gathers failures instead of stopping, and
                ' a line with any failed field is rejected as a whole with code (C).
                If Not Integer.TryParse(values(0), d.emp) Then bOk = False
                If Not Integer.TryParse(values(1), d.asiento) Then bOk = False

                Dim aa As String
                Dim ano As Integer
                Dim mes As Integer
                Dim dia As Integer
                aa = values(2)
                ' Date pieces: the year from characters 1 to 4, the month from 5 to 6 and the day
                ' from character 7 to the end. A failed TryParse leaves 0, New Date then throws,
                ' and the outer handler (D) rolls back the whole import.
                Integer.TryParse(Mid(aa, 1, 4), ano)
                Integer.TryParse(Mid(aa, 5, 2), mes)
                Integer.TryParse(Mid(aa, 7), dia)
                d.fecha = New Date(ano, mes, dia)

                If Not Integer.TryParse(values(3), d.subcuenta) Then bOk = False

                ' Contrapartida and Concepto are taken as text through pre and then cut by their
                ' setters to 12 and 25 characters.
                d.contrapartida = values(4)
                aa = values(5)
                ' num has already normalised these values and turned blank fields into "0". The
                ' space handling only matters for text that still contains spaces.
                aa = Replace(aa, "  ", " ")
                If aa = " " Then aa = "0"
                ' Numbers are parsed with NumberStyles.Number under en-US, which matches the
                ' dot-decimal text that num produces.
                If Not Integer.TryParse(aa, Globalization.NumberStyles.Number, us, d.factura) Then bOk = False

                aa = values(6)
                aa = Replace(aa, "  ", " ")
                If aa = " " Then aa = "0"
                If Not Double.TryParse(aa, Globalization.NumberStyles.Number, us, d.BaseIva) Then bOk = False
                aa = values(7)
                aa = Replace(aa, "  ", " ")
                If aa = " " Then aa = "0"
                If Not Double.TryParse(aa, Globalization.NumberStyles.Number, us, d.TipoIva) Then bOk = False
                aa = values(8)
                aa = Replace(aa, "  ", " ")
                If aa = " " Then aa = "0"
                If Not Single.TryParse(aa, Globalization.NumberStyles.Number, us, d.TipoRecEq) Then bOk = False
                aa = values(9)
                aa = Replace(aa, "  ", " ")
                If aa = " " Then aa = "0"
                If Not Double.TryParse(aa, Globalization.NumberStyles.Number, us, d.Debe) Then bOk = False
                d.Concepto = values(10)
                aa = values(11)
                aa = Replace(aa, "  ", " ")
                If aa = " " Then aa = "0"
                If Not Double.TryParse(aa, Globalization.NumberStyles.Number, us, d.Haber) Then bOk = False

                ' CInt on the normalised document text. Unlike the fields above, a failure here
                ' throws instead of clearing bOk.
                d.Documento = CInt(values(12))

                ' Lines with T in field 30 are never inserted, only checked. The debit and credit
                ' fields of the chosen currency must read exactly "0.00", and field 2 must be one
                ' of the two listed subaccounts, or the import is rolled back. A currency that is
                ' neither peseta, "€" nor a name containing euro in any case aborts the import.
                If InStr(vFields(30), "T") Then
                    Dim bTOk As Boolean = True
                    If InStr(LCase(moneda), "peseta") Then
                        If vFields(4) <> "0.00" Then
                            bTOk = False
                        End If
                        If vFields(6) <> "0.00" Then
                            bTOk = False
                        End If
                    ElseIf moneda = "€" OrElse InStr(LCase(moneda), "euro") Then
                        If vFields(27) <> "0.00" Then
                            bTOk = False
                        End If
                        If vFields(28) <> "0.00" Then
                            bTOk = False
                        End If
                    Else
                        sErr = "(0) eror en línea num=" & (j + 1).ToString
                        trans.Rollback()
                        Return updatedRows
                    End If
                    If Not (vFields(2) = "6690000" OrElse vFields(2) = "7690000") Then
                        bTOk = False
                    End If
                    If Not bTOk Then
                        sErr = "(E) eror en línea num=" & (j + 1).ToString
                        trans.Rollback()
                        Return updatedRows
                    End If
                Else
                    If bOk Then
                        Try
                            ' Forced to isNew so that UpdateAsiento inserts the line, using the
                            ' shared connection and transaction.
                            d.modificado = DiarioMod.isNew
                            Dim rowsAffected As Integer = d.UpdateAsiento(u, conn, trans)
                            ' An insert that reports no row is retried once as an UPDATE keyed on
                            ' Partida. Only if that also touches nothing is the import abandoned
                            ' with code (A).
                            If rowsAffected = 0 Then
                                d.modificado = DiarioMod.modified
                                rowsAffected = d.UpdateAsiento(u, conn, trans)
                                If rowsAffected = 0 Then
                                    sErr = "(A) eror en línea num=" & (j + 1).ToString
                                    trans.Rollback()
                                    Return updatedRows
                                End If
                            End If

                            ' The Integer result serves as a Boolean: any non-zero return from
                            ' UpdateAsiento counts the line.
                            If rowsAffected Then updatedRows += 1
                        Catch ex As Exception
                            ' Code (B) includes the exception text. The count returned reflects
                            ' the lines before the failure, all of which the rollback has undone.
                            sErr = "(B) eror en línea num=" & (j + 1).ToString & " " & ex.ToString
                            trans.Rollback()
                            Return updatedRows
                        End Try
                    Else
                        sErr = "(C) eror en línea num=" & (j + 1).ToString
                        trans.Rollback()
                        Return updatedRows
                    End If
                End If
            Next j
            ' Reached only when every line was written or was a T line that passed its checks.
            trans.Commit()
        Catch ex As Exception
            sErr = "(D) error " & ex.ToString
            If trans IsNot Nothing Then trans.Rollback()
            updatedRows = 0
            ' Hands the failure to the caller after the rollback; updatedRows is cleared but not
            ' returned on this path.
            Throw ex
        Finally
            conn.Close()
        End Try
        Return updatedRows
    End Function
    ''' <summary>
    ''' Deletes every Diario line of company numEmp in one transaction. Returns True after the
    ''' commit. On any error the transaction is rolled back, the exception text goes to sErr and the
    ''' result is False. The number of deleted rows is not reported.
    ''' </summary>
    Public Shared Function BorrarUnEjercicio(ByVal u As CUsuario, ByVal numEmp As Integer, ByRef sErr As String) As Boolean
        Dim i As Integer
        Dim conn As OleDbConnection = Nothing
        Dim trans As OleDbTransaction = Nothing
        Dim ret As Boolean = False
        Try
            sErr = ""
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()
            trans = conn.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)

            Dim dbDeleteCommand As String = "DELETE FROM Diario WHERE Empresa=?;"
            ' The command is created with trans, which OleDb requires on a connection holding a
            ' pending transaction.
            Dim cmdDeleteDiario As New OleDbCommand(dbDeleteCommand, conn, trans)
            Dim pars(0) As OleDbParameter

            pars(0) = New OleDbParameter("@Empresa", OleDbType.Numeric)
            pars(0).Value = numEmp

            For i = 0 To pars.Length - 1
                cmdDeleteDiario.Parameters.Add(pars(i))
            Next i
            cmdDeleteDiario.Connection = conn
            cmdDeleteDiario.ExecuteNonQuery()
            trans.Commit()
            ret = True
        Catch ex As Exception
            sErr = ex.ToString
            If trans IsNot Nothing Then trans.Rollback()
        Finally
            conn.Close()
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Renumbers the entries of company numEmp within year anyo so that they run 1, 2, 3 and so on
    ''' in date order. The first pass copies each line's current Asiento into AsientoOriginal,
    ''' writes 0 into NULL factura, BaseIva, tipoIva and tipoRecEq, and commits. The second pass
    ''' rereads the year and assigns a new consecutive number each time AsientoOriginal changes from
    ''' the previous row. Each pass has its own transaction, so a failure in the second leaves the
    ''' first pass's changes in place. Returns True only after the second commit.
    ''' </summary>
    Public Shared Function renumeracionAsientos(ByVal u As CUsuario, ByVal numEmp As Integer, ByVal anyo As Integer, ByRef sErr As String) As Boolean
        Dim i As Integer
        Dim conn As OleDbConnection = Nothing
        Dim dataset As DataSet = Nothing
        Dim trans As OleDbTransaction = Nothing
        Dim ret As Boolean = False
        Try
            sErr = ""
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()
            dataset = New DataSet()

            Dim dataAdapter As New OleDbDataAdapter
            Dim selection As String
            ' The year filter compares the first four characters of the yyyyMMdd Fecha text with
            ' anyo. numEmp and anyo are integers written straight into the text.
            selection = "SELECT * FROM [diario] " & _
                    " WHERE empresa=" & numEmp.ToString & _
                    " AND mid(fecha,1,4)='" & anyo.ToString & _
                    "' ORDER BY Fecha + Asiento + Partida ASC"

            Dim cmdSelectDiario As New OleDbCommand(selection, conn)


            dataAdapter.SelectCommand = cmdSelectDiario

            ' A failed read only records the query and the error in sErr. The loop then finds no
            ' table and throws, and the outer handler appends that exception and returns False.
            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                sErr = "error e1=" & selection & vbNewLine & ex.ToString
            Finally
                dataAdapter.Dispose()
            End Try
            ' The transaction begins only after the read, so the update commands below are the
            ' ones that need it.
            trans = conn.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)

            'evaluamos la primera vuelta
            For i = 0 To dataset.Tables(0).Rows.Count - 1
                Dim asientoOriginal As Integer = 0
                Dim numFac As Object
                Dim baseIva As Object
                Dim tipoIva, tipoRecEq As Object
                Dim nuevoAsiento As Integer
                Dim partida As Integer

                If dataset.Tables(0).Rows(i).Item("AsientoOriginal") Is DBNull.Value Then
                Else
                    asientoOriginal = CInt(dataset.Tables(0).Rows(i).Item("AsientoOriginal"))
                End If
                partida = CInt(dataset.Tables(0).Rows(i).Item("Partida"))
                nuevoAsiento = CInt(dataset.Tables(0).Rows(i).Item("Asiento"))
                numFac = dataset.Tables(0).Rows(i).Item("factura")
                baseIva = dataset.Tables(0).Rows(i).Item("BaseIva")
                tipoIva = dataset.Tables(0).Rows(i).Item("tipoIva")
                tipoRecEq = dataset.Tables(0).Rows(i).Item("tipoRecEq")
                ' Pass one stores the present entry number as the grouping key for pass two.
                Dim dbUpdateCommand As String = "UPDATE [Diario] " & _
                            " SET Diario.AsientoOriginal=" & nuevoAsiento.ToString

                ' Each NULL among these four columns also gets an explicit 0 in the same UPDATE;
                ' the local variables only track that choice.
                If numFac Is DBNull.Value Then numFac = 0 : dbUpdateCommand &= " ,factura=0"
                If baseIva Is DBNull.Value Then baseIva = 0 : dbUpdateCommand &= " ,baseIva=0"
                If tipoIva Is DBNull.Value Then tipoIva = 0 : dbUpdateCommand &= " ,tipoIva=0"
                If tipoRecEq Is DBNull.Value Then tipoRecEq = 0 : dbUpdateCommand &= " ,tipoRecEq=0"

                dbUpdateCommand &= " WHERE Diario.Partida=" & partida.ToString
                Dim cmdUpdateDiario As New OleDbCommand(dbUpdateCommand, conn, trans)
                Dim rowsAffected As Integer = cmdUpdateDiario.ExecuteNonQuery()
                ' Every update must hit exactly one row. Otherwise the transaction is rolled back
                ' and the code leaves through salir1, with the Finally block still closing the
                ' connection.
                If rowsAffected <> 1 Then
                    sErr &= "La partida " & partida.ToString & " no se ha podido actualizar en la 1ª vuelta." & vbNewLine
                    trans.Rollback()
                    GoTo salir1
                End If
            Next i
            ' Pass one is committed and its connection closed before pass two opens a fresh one.
            trans.Commit()
            conn.Close()

            '2ª fase de renumeración.
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()
            dataset = New DataSet()

            dataAdapter = New OleDbDataAdapter
            ' Ordering by Fecha, Asiento and Partida keeps the lines of one entry together when
            ' they share a date, so they receive the same new number.
            selection = "SELECT * FROM [diario]  WHERE empresa=" & numEmp.ToString & " AND mid(fecha,1,4)='" & anyo.ToString & "' ORDER BY Fecha,Asiento,Partida ASC"

            cmdSelectDiario = New OleDbCommand(selection, conn)


            dataAdapter.SelectCommand = cmdSelectDiario

            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                sErr &= ex.ToString
                ' A failed reread jumps to salir3, past the Return. The Finally block closes the
                ' connection and the function yields False.
                GoTo salir3
            Finally
                dataAdapter.Dispose()
            End Try

            trans = conn.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
            ' New numbering starts at 1 on each run. origen1 = -1 differs from any non-negative
            ' original number, so the first row opens entry 1.
            Dim ultAsiento1 As Integer = 0
            Dim origen1 As Integer = -1
            For i = 0 To dataset.Tables(0).Rows.Count - 1
                Dim partida, AsientoOriginal As Integer
                partida = CInt(dataset.Tables(0).Rows(i).Item("Partida"))
                AsientoOriginal = CInt(dataset.Tables(0).Rows(i).Item("AsientoOriginal"))
                ' Example: originals 7, 7, 12, 15, 15 in sort order become 1, 1, 2, 3, 3. An
                ' original number that reappears after a different one starts a new entry.
                If AsientoOriginal <> origen1 Then
                    ultAsiento1 += 1
                    origen1 = AsientoOriginal
                End If

                Dim dbUpdateCommand As String = "UPDATE [Diario] " & _
                        " SET Diario.Asiento=" & ultAsiento1.ToString & _
                        " WHERE Diario.Partida=" & partida.ToString

                Dim cmdUpdateDiario As New OleDbCommand(dbUpdateCommand, conn, trans)
                Dim rowsAffected As Integer = cmdUpdateDiario.ExecuteNonQuery()
                ' Same exactly-one-row rule as in pass one. A miss rolls back only pass two,
                ' because pass one is already committed.
                If rowsAffected <> 1 Then
                    sErr &= "La partida " & partida.ToString & " no s'ha pogut actualitzar a la 2ª volta." & vbNewLine
                    trans.Rollback()
                    GoTo salir1
                End If
            Next i
            trans.Commit()
            ret = True
        Catch ex As Exception
            Try
                sErr &= ex.ToString
                trans.Rollback()
            Catch ex1 As Exception
            End Try
        Finally
            conn.Close()
        End Try
salir1:
        Return ret
salir3:
    End Function
    ''' <summary>
    ''' Renumbers invoice numbers for company numEmp in year anyo, starting at desdeFra. It works on
    ''' lines in subaccounts 4770000 to 4779999 when bEmitidas is True and 4720000 to 4729999
    ''' otherwise. Lines are taken in date, entry and line order, and each line with a positive
    ''' factura gets the next number; lines with 0 or NULL are skipped and keep their value. All
    ''' updates share one transaction. Example: desdeFra 1 and factura values 5, 0, 9 become 1, 0,
    ''' 2.
    ''' </summary>
    Public Shared Function renumeracionFras( _
                                    ByVal u As CUsuario _
                                    , ByVal bEmitidas As Boolean _
                                    , ByVal numEmp As Integer _
                                    , ByVal desdeFra As Integer _
                                    , ByVal anyo As Integer _
                                    , ByRef sErr As String _
                            ) As Boolean
        Dim i As Integer
        Dim ret As Boolean = False
        Dim nuevoNumFac As Integer
        nuevoNumFac = desdeFra

        'Conectamos y traemos los asientos
        Dim conn As OleDbConnection = Nothing
        ' The connection opens outside any Try, so a failure here reaches the caller as an
        ' exception instead of going into sErr.
        conn = New OleDbConnection(u.sconncontajunfor(""))
        conn.Open()
        Dim dataset As New DataSet()

        Dim dataAdapter2 As New OleDbDataAdapter
        Dim selection As String
        If bEmitidas Then
            selection = "SELECT * FROM [diario] " & _
                    " WHERE empresa=" & numEmp.ToString & _
                    " AND mid(fecha,1,4)='" & anyo.ToString & _
                    "' AND subcuenta>=4770000 AND subcuenta<=4779999 " & _
                    " ORDER BY Fecha,Asiento,Partida ASC"
        Else
            selection = "SELECT * FROM [diario] " & _
                    " WHERE empresa=" & numEmp.ToString & _
                    " AND mid(fecha,1,4)='" & anyo.ToString & _
                    "' AND subcuenta>=4720000 AND subcuenta<=4729999 " & _
                    " ORDER BY Fecha,Asiento,Partida ASC"
        End If

        Dim cmdSelectDiario As New OleDbCommand(selection, conn)


        dataAdapter2.SelectCommand = cmdSelectDiario

        Try
            ' A failed read closes the connection and returns False through salir2.
            dataAdapter2.Fill(dataset, "Diario")
        Catch ex As Exception
            sErr &= ex.ToString
            conn.Close()
            GoTo salir2
        Finally
            dataAdapter2.Dispose()
        End Try

        'Reordenamos las facturas
        Dim trans As OleDbTransaction = Nothing
        Try
            trans = conn.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)
            For i = 0 To dataset.Tables(0).Rows.Count - 1
                Dim numFac As Object
                Dim asientoOrigen As Integer
                Dim partida As Integer

                asientoOrigen = 0
                numFac = dataset.Tables(0).Rows(i).Item("factura")
                ' AndAlso keeps DBNull out of the comparison; numFac > 0 is then evaluated
                ' late-bound on the boxed value.
                If (Not numFac Is DBNull.Value) AndAlso (numFac > 0) Then
                    partida = CInt(dataset.Tables(0).Rows(i).Item("Partida"))
                    asientoOrigen = CInt(dataset.Tables(0).Rows(i).Item("Asiento"))
                    Dim dbUpdateCommand As String = "UPDATE [Diario] " & _
                        " SET Diario.Factura=" & nuevoNumFac.ToString & _
                        " WHERE Diario.Partida=" & partida.ToString

                    Dim cmdUpdateDiario As New OleDbCommand(dbUpdateCommand, conn, trans)
                    Dim rowsAffected As Integer = cmdUpdateDiario.ExecuteNonQuery()
                    ' A miss rolls back and exits with False; the Finally block still closes the
                    ' connection.
                    If rowsAffected <> 1 Then
                        sErr &= "La partida " & partida.ToString & " no se ha podido actualizar. Num.asiento: " & asientoOrigen.ToString & vbNewLine
                        trans.Rollback()
                        Exit Function
                    End If
                    ' The counter advances only after a successful update, so the numbers assigned
                    ' have no gaps.
                    nuevoNumFac += 1
                End If
            Next i
            trans.Commit()
            ret = True
        Catch ex As Exception
            sErr &= ex.ToString
            trans.Rollback()
        Finally
            conn.Close()
        End Try
salir2:
        Return ret
    End Function

    ''' <summary>
    ''' Closes company numEmp's year and opens the next one in company numEmpApertura, all in one
    ''' transaction. A regularization entry zeroes subaccounts 6000000 to 7999999 against 1290000. A
    ''' closing entry with the next number then zeroes each non-zero balance in 1000000 to 6999999,
    ''' with the regularization included, and each closing line is mirrored as an opening line in
    ''' numEmpApertura. Last, EjerCerrado is set on the company row. Returns True only after the
    ''' commit; errors go to sErr and give False.
    ''' </summary>
    Public Shared Function AsientosRegularizacionYCierre( _
                                    ByVal u As CUsuario _
                                    , ByVal numEmp As Integer _
                                    , ByVal numEmpApertura As Integer _
                                    , ByVal fchApertura As Date _
                                    , ByVal fchCierre As Date _
                                    , ByRef sErr As String _
                            ) As Boolean
        Dim conn As OleDbConnection = Nothing
        Dim ret As Boolean = False
        Try
            sErr = ""
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()
            Dim dataset As New DataSet()

            Dim dataAdapter As New OleDbDataAdapter
            Dim selection As String
            Dim i As Integer
            Dim ultAsiento As Integer = 0

            'Obtenemos el último asiento del ejercicio
            selection = ""
            ' Highest entry of the closing company. The regularization entry takes the next number
            ' and the closing entry the one after it.
            selection = "SELECT Asiento " & _
                        " FROM [diario] " & _
                        " WHERE   Empresa=" & numEmp.ToString
            selection &= " ORDER BY Asiento DESC"

            ' The reads also run inside the transaction, so the later balance query sees the
            ' regularization lines inserted before it.
            Dim trans As OleDbTransaction = conn.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)

            Dim cmdSelectDiario As New OleDbCommand(selection, conn, trans)

            dataAdapter.SelectCommand = cmdSelectDiario

            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                sErr = selection & vbNewLine & ex.ToString
                ' GoTo salir jumps to the label at the end of the Try, skipping the commit. ret
                ' stays False and the Finally block closes the connection.
                GoTo salir
            Finally
                dataAdapter.Dispose()
            End Try
            ' The company needs at least one line. With none, this throws and ends in the outer
            ' catch, which returns False with the error in sErr.
            Dim asientoRegularizacion As Integer = CInt(dataset.Tables(0).Rows(0).Item("Asiento") + 1)
            ' Clearing the tables lets each following fill land in Tables(0) again.
            dataset.Tables.Clear()

            'Obtenemos el asiento para el inicial del otro ejercicio
            selection = ""
            selection = "SELECT Asiento " & _
                        " FROM [diario] " & _
                        " WHERE   Empresa=" & numEmpApertura.ToString
            selection &= " ORDER BY Asiento DESC"
            cmdSelectDiario = New OleDbCommand(selection, conn, trans)

            dataAdapter.SelectCommand = cmdSelectDiario

            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                sErr = ex.ToString
                GoTo salir
            Finally
                dataAdapter.Dispose()
            End Try
            ' A year that has no lines yet opens at entry 1.
            Dim asientoApertura As Integer = If(dataset.Tables(0).Rows.Count = 0, 1, CInt(dataset.Tables(0).Rows(0).Item("Asiento") + 1))
            dataset.Tables.Clear()

            'Obtenemos el total debe-haber en cuentas de resultados (ejercicio comercial 6 y 7)
            selection = ""
            ' Balance per subaccount as debit minus credit, with each line's amounts rounded to
            ' cents before summing. Only subaccounts 6000000 to 7999999 that also exist in
            ' Subcuentas appear, because of the join.
            selection = "SELECT sum(round(diario.debe*100)/100)-sum(round(diario.haber*100)/100) AS total,titulo,diario.subcuenta " & _
                        " FROM [diario],[Subcuentas] " & _
                        " WHERE diario.empresa=" & numEmp.ToString & _
                        " AND diario.subcuenta=Subcuentas.subcuenta " & _
                        " AND diario.subcuenta>=6000000 AND diario.subcuenta<=7999999"
            selection &= " GROUP BY diario.Subcuenta,Subcuentas.titulo"
            cmdSelectDiario = New OleDbCommand(selection, conn, trans)

            dataAdapter.SelectCommand = cmdSelectDiario
            Dim totalResultado As Double = 0
            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                sErr = selection & vbNewLine & ex.ToString
                GoTo salir
            Finally
                dataAdapter.Dispose()
            End Try
            totalResultado = 0
            ' Each non-zero balance gets a line that cancels it: a positive (debit) balance is
            ' credited and a negative one debited. Example: 900.25 gives Haber 900.25, and -150
            ' gives Debe 150. totalResultado accumulates the balances for the counterpart line.
            For i = 0 To dataset.Tables(0).Rows.Count - 1
                Dim importe As Double
                Dim debe, haber As Double
                importe = dataset.Tables(0).Rows(i).Item("total")
                importe = Math.Round(importe, 2)
                totalResultado += importe
                ' A Double used as a condition is True for any non-zero value, so zero balances
                ' get no line.
                If importe Then
                    If importe > 0 Then
                        debe = 0
                        haber = importe
                    Else
                        debe = -importe
                        haber = 0
                    End If

                    Dim asiento As Integer
                    Dim subcuenta As Integer
                    Dim contrapartida As String
                    Dim factura As Integer
                    Dim BaseIVA As Double
                    Dim tipoIva As Double
                    Dim tipoRecEq As Double
                    Dim concepto As String
                    Dim fecha As String

                    concepto = "Asiento de Regularización"
                    fecha = String.Format("{0:yyyyMMdd}", fchCierre)
                    asiento = asientoRegularizacion
                    subcuenta = dataset.Tables(0).Rows(i).Item("Subcuenta")
                    contrapartida = ""
                    factura = 0
                    BaseIVA = 0
                    tipoIva = 0
                    tipoRecEq = 0


                    ' Values are spliced into the INSERT as text: numbers through num with a dot
                    ' decimal, text through Apostrofe as quoted literals.
                    Dim values As String() = New String() _
                            {numEmp.ToString, asiento.ToString _
                             , Apostrofe(fecha), num(subcuenta), Apostrofe(contrapartida), num(factura), num(BaseIVA), num(tipoIva), num(tipoRecEq) _
                             , num(debe), Apostrofe(concepto), num(haber)}
                    selection = "INSERT INTO [diario] " & _
                     " (Empresa,Asiento,Fecha,Subcuenta,Contrapartida,Factura,BaseIva,TipoIVA,TipoRecEq,Debe,Concepto,Haber) " & _
                     " VALUES (@1@,@2@,@3@,@4@,@5@,@6@,@7@,@8@,@9@,@10@,@11@,@12@)"
                    ' Placeholders @1@ to @12@ are replaced by position. The closing @ keeps @1@
                    ' from matching inside @10@, @11@ or @12@.
                    For j As Integer = 0 To values.Length - 1
                        selection = Replace(selection, "@" & j + 1 & "@", values(j))
                    Next j

                    Dim cmd As New OleDbCommand(selection, conn, trans)
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        trans.Rollback()
                        sErr = "Error en Asiento de Regularización:" & vbNewLine & selection & vbNewLine & ex.ToString
                        GoTo salir
                    End Try
                End If
            Next i

            'Ahora ponemos la cta de Pérdidas o Ganancia.
            'Será: 1290000 Pérdidas o 1200000 Ganancias
            Dim importeRegularizacion As Double
            ' The counterpart on 1290000 takes the opposite of the summed balances, which balances
            ' the entry. Example: balances summing to 500 give -500 here, so 1290000 receives Debe
            ' 500 against a net 500 credited by the cancelling lines.
            importeRegularizacion = -totalResultado
            importeRegularizacion = Math.Round(importeRegularizacion, 2)
            Dim debeRegs, haberRegs As Double
            If importeRegularizacion > 0 Then
                debeRegs = 0
                haberRegs = importeRegularizacion
            Else
                debeRegs = -importeRegularizacion
                haberRegs = 0
            End If

            Dim concepto1, fecha1 As String
            Dim asiento3, subcuenta3 As Integer
            Dim contrapartida1 As String
            Dim factura1 As Integer
            Dim BaseIVA1 As Double
            Dim tipoIva1 As Double
            Dim tipoRecEq1 As Double

            concepto1 = "Asiento de Regularización"
            fecha1 = String.Format("{0:yyyyMMdd}", fchCierre)
            asiento3 = asientoRegularizacion
            subcuenta3 = 1290000
            contrapartida1 = ""
            factura1 = 0
            BaseIVA1 = 0
            tipoIva1 = 0
            tipoRecEq1 = 0
            Dim values2 As String() = New String() _
                            {numEmp.ToString, asiento3.ToString _
                            , Apostrofe(fecha1), num(subcuenta3), Apostrofe(contrapartida1), num(factura1), num(BaseIVA1), num(tipoIva1), num(tipoRecEq1) _
                            , num(debeRegs), Apostrofe(concepto1), num(haberRegs)}
            selection = "INSERT INTO [diario] " & _
                            " (Empresa,Asiento,Fecha,Subcuenta,Contrapartida,Factura,BaseIva,TipoIVA,TipoRecEq,Debe,Concepto,Haber) " & _
                            " VALUES (@1@,@2@,@3@,@4@,@5@,@6@,@7@,@8@,@9@,@10@,@11@,@12@)"
            For i = 0 To values2.Length - 1
                selection = Replace(selection, "@" & i + 1 & "@", values2(i))
            Next i

            Dim cmd3 As New OleDbCommand(selection, conn, trans)
            Try
                ' Unlike the loop lines, this counterpart is written even when both of its amounts
                ' are 0.
                cmd3.ExecuteNonQuery()
            Catch ex As Exception
                trans.Rollback()
                sErr = "Error en Asiento de Regularización:" & vbNewLine & selection & vbNewLine & ex.ToString
                GoTo salir
            End Try
            Dim totalAnterior As Double
            totalAnterior = totalResultado

            'Ahora sí, consultamos de nuevo, en el mismo trans todo el ejercicio
            'para que nos cree los cierres con los nuevos saldos de regularización incluidos.
            selection = ""
            ' Second balance query in the same transaction, over 1000000 to 6999999. It already
            ' sees the regularization lines: 1290000 includes its new amount, and subaccounts
            ' 6000000 to 6999999 net to zero and are skipped.
            selection = "SELECT sum(round(diario.debe*100)/100)-sum(round(diario.haber*100)/100) AS total,titulo,diario.subcuenta " & _
                        " FROM [diario],[Subcuentas] " & _
                        " WHERE diario.empresa=" & numEmp.ToString & _
                        " AND diario.subcuenta=Subcuentas.subcuenta " & _
                        " AND diario.subcuenta>=1000000 AND diario.subcuenta<=6999999"
            selection &= " GROUP BY diario.Subcuenta,Subcuentas.titulo"
            cmdSelectDiario = New OleDbCommand(selection, conn, trans)

            dataAdapter.SelectCommand = cmdSelectDiario

            totalResultado = 0
            ' Clearing the tables makes this result Tables(0) again.
            dataset.Tables.Clear()
            Try
                dataAdapter.Fill(dataset, "Diario")
            Catch ex As Exception
                sErr = selection & vbNewLine & ex.ToString
                GoTo salir
            Finally
                dataAdapter.Dispose()
            End Try

            For i = 0 To dataset.Tables(0).Rows.Count - 1
                Dim importe As Double
                Dim debe, haber As Double
                Dim asiento2 As Integer
                Dim fecha2 As String
                Dim contrapartida2 As String
                Dim factura2 As Integer
                Dim BaseIVA2 As Double
                Dim tipoIva2 As Double
                Dim tipoRecEq2 As Double
                Dim concepto2 As String
                Dim subcuenta2 As Integer
                importe = dataset.Tables(0).Rows(i).Item("total")
                importe = Math.Round(importe, 2)
                ' Each non-zero balance produces two lines: a closing line in numEmp (entry
                ' asientoRegularizacion + 1) that cancels it, and an opening line in
                ' numEmpApertura (entry asientoApertura) that restores it.
                If importe Then
                    If importe > 0 Then
                        debe = 0
                        haber = importe
                    Else
                        debe = -importe
                        haber = 0
                    End If

                    concepto1 = "Asiento de Cierre"
                    fecha1 = String.Format("{0:yyyyMMdd}", fchCierre)
                    asiento2 = asientoRegularizacion + 1
                    subcuenta3 = dataset.Tables(0).Rows(i).Item("Subcuenta")
                    contrapartida1 = ""
                    factura1 = 0
                    BaseIVA1 = 0
                    tipoIva1 = 0
                    tipoRecEq1 = 0


                    Dim values3 As String() = New String() _
                            {numEmp.ToString, asiento2.ToString _
                             , Apostrofe(fecha1), num(subcuenta3), Apostrofe(contrapartida1), num(factura1), num(BaseIVA1), num(tipoIva1), num(tipoRecEq1) _
                             , num(debe), Apostrofe(concepto1), num(haber)}
                    selection = "INSERT INTO [diario] " & _
                     " (Empresa,Asiento,Fecha,Subcuenta,Contrapartida,Factura,BaseIva,TipoIVA,TipoRecEq,Debe,Concepto,Haber) " & _
                     " VALUES (@1@,@2@,@3@,@4@,@5@,@6@,@7@,@8@,@9@,@10@,@11@,@12@)"
                    For j As Integer = 0 To values3.Length - 1
                        selection = Replace(selection, "@" & j + 1 & "@", values3(j))
                    Next j

                    Dim cmd2 As New OleDbCommand(selection, conn, trans)
                    If debe <> 0 OrElse haber <> 0 Then
                        Try
                            cmd2.ExecuteNonQuery()
                        Catch ex As Exception
                            trans.Rollback()
                            sErr = "Error en Asiento de Cierre:" & vbNewLine & selection & vbNewLine & ex.ToString
                            GoTo salir
                        End Try
                    End If

                    ' The amounts are recomputed the same way. The opening line then swaps them by
                    ' passing haber into the Debe column and debe into Haber. Example: a debit
                    ' balance of 300 closes with Haber 300 and reopens with Debe 300.
                    If importe > 0 Then
                        debe = 0
                        haber = importe
                    Else
                        debe = -importe
                        haber = 0
                    End If

                    concepto2 = "Asiento de Apertura"
                    fecha2 = String.Format("{0:yyyyMMdd}", fchApertura)
                    asiento2 = asientoApertura
                    subcuenta2 = dataset.Tables(0).Rows(i).Item("Subcuenta")
                    contrapartida2 = ""
                    factura2 = 0
                    BaseIVA2 = 0
                    tipoIva2 = 0
                    tipoRecEq2 = 0
                    Dim values4 As String() = New String() _
                             {numEmpApertura.ToString, asiento2.ToString _
                             , Apostrofe(fecha2), num(subcuenta2), Apostrofe(contrapartida2), num(factura2), num(BaseIVA2), num(tipoIva2), num(tipoRecEq2) _
                             , num(haber), Apostrofe(concepto2), num(debe)}
                    selection = "INSERT INTO [diario] " & _
                     " (Empresa,Asiento,Fecha,Subcuenta,Contrapartida,Factura,BaseIva,TipoIVA,TipoRecEq,Debe,Concepto,Haber) " & _
                     " VALUES (@1@,@2@,@3@,@4@,@5@,@6@,@7@,@8@,@9@,@10@,@11@,@12@)"
                    For j As Integer = 0 To values4.Length - 1
                        selection = Replace(selection, "@" & j + 1 & "@", values4(j))
                    Next j

                    Dim cmd4 As New OleDbCommand(selection, conn, trans)
                    If debe <> 0 OrElse haber <> 0 Then
                        Try
                            cmd4.ExecuteNonQuery()
                        Catch ex As Exception
                            trans.Rollback()
                            sErr = "Error en Asiento de Apertura:" &
                              vbNewLine & selection & vbNewLine & ex.ToString
                        End Try
                    End If
                End If
            Next i

            'Comprobaciones absurdas
            If Math.Abs(totalAnterior) <> Math.Abs(totalResultado) Then
            End If

            'Finalmente metemos el asiento de cierre
            'Ahora ponemos la cta de Pérdidas o Ganancia.
            'Será: 1290000 Pérdidas o 1200000 Ganancias

            importeRegularizacion = -totalResultado
            ' The final closing line on 1290000 uses the negated running total and is written only
            ' when one of its amounts is non-zero.
            importeRegularizacion = Math.Round(importeRegularizacion, 2)
            If importeRegularizacion > 0 Then
                debeRegs = 0
                haberRegs = importeRegularizacion
            Else
                debeRegs = -importeRegularizacion
                haberRegs = 0
            End If

            concepto1 = "Asiento de Cierre"
            fecha1 = String.Format("{0:yyyyMMdd}", fchCierre)
            asiento3 = asientoRegularizacion + 1
            subcuenta3 = 1290000
            contrapartida1 = ""
            factura1 = 0
            BaseIVA1 = 0
            tipoIva1 = 0
            tipoRecEq1 = 0
            Dim values5 As String() = New String() _
                            {numEmp.ToString, asiento3.ToString _
                            , Apostrofe(fecha1), num(subcuenta3), Apostrofe(contrapartida1), num(factura1), num(BaseIVA1), num(tipoIva1), num(tipoRecEq1) _
                            , num(debeRegs), Apostrofe(concepto1), num(haberRegs)}
            selection = "INSERT INTO [diario] " & _
                            " (Empresa,Asiento,Fecha,Subcuenta,Contrapartida,Factura,BaseIva,TipoIVA,TipoRecEq,Debe,Concepto,Haber) " & _
                            " VALUES (@1@,@2@,@3@,@4@,@5@,@6@,@7@,@8@,@9@,@10@,@11@,@12@)"
            For i = 0 To values5.Length - 1
                selection = Replace(selection, "@" & i + 1 & "@", values5(i))
            Next i

            Dim cmd5 As New OleDbCommand(selection, conn, trans)
            If debeRegs <> 0 OrElse haberRegs <> 0 Then
                Try
                    cmd5.ExecuteNonQuery()
                Catch ex As Exception
                    trans.Rollback()
                    sErr = "Error en Asiento de Cierre:" & vbNewLine & selection & vbNewLine & ex.ToString
                End Try
            End If

            ' A non-zero running total at this point rolls back the whole close and returns False.
            If totalResultado <> 0 Then
                trans.Rollback()
                sErr = "Error. El total en la apetura no es cero.:" & vbNewLine & selection & vbNewLine
                GoTo salir
            End If
            'Grabamos el asiento de apertura
            importeRegularizacion = -totalResultado
            importeRegularizacion = Math.Round(importeRegularizacion, 2)
            Dim debeApe, haberApe As Double
            Dim cta As Integer
            Dim fchApe As String
            Dim concApe As String
            Dim asApert As Integer
            If importeRegularizacion > 0 Then
                debeApe = 0
                haberApe = importeRegularizacion
            Else
                debeApe = -importeRegularizacion
                haberApe = 0
            End If

            concApe = "Asiento de Apertura"
            fchApe = String.Format("{0:yyyyMMdd}", fchApertura)
            asApert = asientoApertura
            ' A positive amount goes to 1200000, otherwise to 1210000. The amounts are again
            ' swapped into the opening company's columns, and nothing is written when both are 0.
            If importeRegularizacion > 0 Then
                cta = 1200000 'Beneficios
            Else
                cta = 1210000
            End If
            contrapartida1 = ""
            factura1 = 0
            BaseIVA1 = 0
            tipoIva1 = 0
            tipoRecEq1 = 0
            Dim values6 As String() = New String() _
                            {numEmpApertura.ToString, asApert.ToString _
                            , Apostrofe(fchApe), num(cta), Apostrofe(contrapartida1), num(factura1), num(BaseIVA1), num(tipoIva1), num(tipoRecEq1) _
                            , num(haberApe), Apostrofe(concApe), num(debeApe)}
            selection = "INSERT INTO [diario] " & _
                            " (Empresa,Asiento,Fecha,Subcuenta,Contrapartida,Factura,BaseIva,TipoIVA,TipoRecEq,Debe,Concepto,Haber) " & _
                            " VALUES (@1@,@2@,@3@,@4@,@5@,@6@,@7@,@8@,@9@,@10@,@11@,@12@)"
            For i = 0 To values6.Length - 1
                selection = Replace(selection, "@" & i + 1 & "@", values6(i))
            Next i

            Dim cmdApe As New OleDbCommand(selection, conn, trans)
            If debeApe <> 0 OrElse haberApe <> 0 Then
                Try
                    cmdApe.ExecuteNonQuery()
                Catch ex As Exception
                    trans.Rollback()
                    sErr = "Error en el asiento de apertura:" & vbNewLine & selection
                    GoTo salir
                End Try
            End If

            'Indicamos en la tabla Empresas, que el ejercicio se ha cerrado
            selection = "UPDATE [Empresas] " & vbNewLine & _
                        " SET EjerCerrado=TRUE" & _
                        " WHERE Empresa=" & numEmp.ToString
            ' Flags the closing company's year as closed in the same transaction, so the ledger
            ' lines and the flag commit or roll back together.
            Dim cmdUpdate As New OleDbCommand(selection, conn, trans)
            Try
                cmdUpdate.ExecuteNonQuery()
            Catch ex As Exception
                trans.Rollback()
                sErr = "Error en Asiento de Apertura:" & vbNewLine & selection & vbNewLine & ex.ToString
                GoTo salir
            End Try

            trans.Commit()
            ret = True
' Normal flow passes this label with ret True; the GoTo paths land here with ret False.
salir:
        Catch ex As Exception
            sErr &= ex.ToString
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Undoes AsientosRegularizacionYCierre in one transaction. It deletes numEmp's lines whose
    ''' lowercased concept equals the closing or regularization label, deletes numEmpApertura's
    ''' lines with the opening label, and clears EjerCerrado. Matching is on the Concepto text, so
    ''' any line carrying one of those exact labels is removed too. Returns True only after the
    ''' commit; errors roll back, put the query and the exception in sErr, and give False.
    ''' </summary>
    Public Shared Function CancelarCierre( _
                                        ByVal u As CUsuario _
                                        , ByVal numEmp As Integer _
                                        , ByVal numEmpApertura As Integer _
                                        , ByRef sErr As String _
                                ) As Boolean
        Dim conn As OleDbConnection = Nothing
        Dim ret As Boolean = False
        Dim trans As OleDbTransaction = Nothing
        Dim selection As String = ""
        Dim totalAfectados As Integer

        totalAfectados = 0
        Try
            sErr = ""
            conn = New OleDbConnection(u.sconncontajunfor(""))
            conn.Open()
            ' LCASE makes the match case-insensitive, but the accented label must still match
            ' character for character.
            selection = "DELETE FROM [Diario] " & _
                    " WHERE Empresa=" & numEmp.ToString &
                    " AND (LCASE(Concepto)='asiento de cierre' OR LCASE(Concepto)='asiento de regularización')"

            trans = conn.BeginTransaction(System.Data.IsolationLevel.ReadUncommitted)

            Dim cmdDeleteDiario As New OleDbCommand(selection, conn, trans)
            totalAfectados = cmdDeleteDiario.ExecuteNonQuery()
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            sErr = "Se produjo un error cancelando el cierre: " & vbNewLine & selection & vbNewLine & ex.ToString()
            ' conn is Nothing when opening failed, hence the guard before closing.
            If conn IsNot Nothing Then conn.Close()
            GoTo salir
        End Try

        Try
            selection = "DELETE FROM [Diario] " & _
                " WHERE Empresa=" & numEmpApertura.ToString() & _
                " AND LCASE(Concepto)='asiento de apertura'"
            ' Runs on the same transaction as the first delete, so both deletions commit or roll
            ' back together.
            Dim cmdDeleteDiario2 As New OleDbCommand(selection, conn, trans)
            totalAfectados += cmdDeleteDiario2.ExecuteNonQuery()
        Catch ex As Exception
            trans.Rollback()
            sErr = "Se produjo un error cancelando el cierre: " & vbNewLine & selection & vbNewLine & ex.ToString()
            conn.Close()
            GoTo salir
        End Try

        Try
            ' Clears the closed flag as the last step before the commit.
            selection = "UPDATE [Empresas] " & vbNewLine & _
                        " SET EjerCerrado=FALSE" & _
                        " WHERE Empresa=" & numEmp.ToString
            Dim cmdUpdate As New OleDbCommand(selection, conn, trans)
            Try
                cmdUpdate.ExecuteNonQuery()
            Catch ex As Exception
                trans.Rollback()
                sErr = "Se produjo un error cancelando el cierre (en el asiento de apertura): " & _
                vbNewLine & selection & vbNewLine & ex.ToString()
                GoTo salir
            End Try

            trans.Commit()
            ret = True
        Catch ex As Exception
            trans.Rollback()
            sErr = "Se produjo un error cancelando el cierre: " & vbNewLine & selection & vbNewLine & ex.ToString()
        Finally
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
salir:
        Return ret
    End Function
    ''' <summary>
    ''' Compacts and repairs the user's ledger database, the file that u.sRutaContaCynebex names:
    ''' JRO's CompactDatabase writes a compacted copy beside it, which then takes the old file's
    ''' place. True on success; on failure sErr holds the exception text and the result is False.
    ''' </summary>
    Public Shared Function repairDatabase(ByVal u As CUsuario, ByRef sErr As String) As Boolean
        Dim ret As Boolean = False
        Try
            sErr = ""
            Dim sFile As String = u.sRutaContaCynebex
            Dim sCompactada As String = sFile & ".compactada"
            ' A leftover copy from an earlier run is removed first, so the compaction has a free
            ' target name.
            If IO.File.Exists(sCompactada) Then IO.File.Delete(sCompactada)

            ' Late-bound COM object. If the component is not registered the call fails at run
            ' time, and that failure lands in sErr.
            Dim jro As Object = CreateObject("JRO.JetEngine")
            jro.CompactDatabase("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sFile, _
                                "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sCompactada)

            ' The original is deleted only after the compaction succeeded, so an exception before
            ' this point leaves it untouched. A failure between the delete and the move would
            ' leave only the .compactada copy.
            IO.File.Delete(sFile)
            IO.File.Move(sCompactada, sFile)
            ret = True
        Catch ex As Exception
            sErr = ex.ToString
        End Try
        Return ret
    End Function
End Class 'CDiario
