' Stand-in for the COM class JRO.JetEngine (Jet Replication Objects), which can't be had here.
' CreateObject("JRO.JetEngine") finds it by its ProgId. CompactDatabase writes a compacted copy of
' the source database into the destination file with SQLite's VACUUM INTO; both files are found
' by the OleDb stand-in's path rules.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices

Namespace Global.JRO

    <ProgId("JRO.JetEngine")>
    Public Class JetEngine

        Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal Destconnection As String)
            Dim conn As New OleDbConnection(SourceConnection)
            conn.Open()
            Try
                Dim cmd As New OleDbCommand("VACUUM INTO ?", conn)
                Dim destino As New OleDbParameter("@destino", OleDbType.LongVarWChar)
                destino.Value = OleDbConnection.FilePath(Destconnection)
                cmd.Parameters.Add(destino)
                cmd.ExecuteNonQuery()
            Finally
                conn.Close()
            End Try
        End Sub

    End Class

End Namespace
