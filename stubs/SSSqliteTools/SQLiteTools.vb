' Stand-in for the SSSqliteTools library that KIMonitor calls, which cannot be had here. It does the
' same work over Mono.Data.Sqlite and the system libsqlite3: one open connection, queries returned
' as a rows x columns string array, updates, and the last error text. The password is accepted but
' not used: stock SQLite has no encryption, so the file is opened plainly. Backslashes in a Windows
' path are turned into slashes so the same file opens here.
Imports Mono.Data.Sqlite

Public Class SQLiteTools
    Private _Connection As SqliteConnection
    Private _sErrMsg As String = ""

    Public Function DBConnect(ByVal sFile As String, ByVal sPassword As String) As Boolean
        Try
            Dim conn As New SqliteConnection("Data Source=" & sFile.Replace("\", "/") & ";FailIfMissing=True")
            conn.Open()
            If _Connection IsNot Nothing Then _Connection.Dispose()
            _Connection = conn
            Return True
        Catch ex As Exception
            _sErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills sValue with one row per result row and one column per selected column; no rows gives
    ''' GetLength(0) = 0. A NULL field becomes "".
    ''' </summary>
    Public Function SelectTable(ByVal sSQL As String, ByRef sValue(,) As String) As Boolean
        Try
            Dim rows As New List(Of String())
            Dim iColumns As Integer
            Using cmd As SqliteCommand = NewCommand(sSQL), reader As SqliteDataReader = cmd.ExecuteReader()
                iColumns = reader.FieldCount
                While reader.Read()
                    Dim row(iColumns - 1) As String
                    For i As Integer = 0 To iColumns - 1
                        row(i) = Convert.ToString(reader.GetValue(i))
                    Next
                    rows.Add(row)
                End While
            End Using
            sValue = New String(rows.Count - 1, iColumns - 1) {}
            For i As Integer = 0 To rows.Count - 1
                For ii As Integer = 0 To iColumns - 1
                    sValue(i, ii) = rows(i)(ii)
                Next
            Next
            Return True
        Catch ex As Exception
            _sErrMsg = ex.Message
            Return False
        End Try
    End Function

    Public Function UpdateTable(ByVal sSQL As String) As Boolean
        Try
            Using cmd As SqliteCommand = NewCommand(sSQL)
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            _sErrMsg = ex.Message
            Return False
        End Try
    End Function

    Public Function GetErrMsg() As String
        Return _sErrMsg
    End Function

    Private Function NewCommand(ByVal sSQL As String) As SqliteCommand
        If _Connection Is Nothing Then Throw New InvalidOperationException("database is not connected")
        Return New SqliteCommand(sSQL, _Connection)
    End Function
End Class
