' Stand-in for System.Data.OleDb, which Mono does not implement. ERP.exe compiles it in only off
' Windows, so the files' own OleDb lines bind to it unchanged. The front-end file is a SQLite
' file: the Jet SQL that the files send is turned into SQLite's and run through Mono.Data.Sqlite.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Private mConnectionString As String = ""
        Friend Sqlite As SqliteConnection

        Public Property ConnectionString() As String
            Get
                Return mConnectionString
            End Get
            Set(ByVal Value As String)
                mConnectionString = Value
            End Set
        End Property

        Public ReadOnly Property State() As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return ConnectionState.Open
            End Get
        End Property

        ''' <summary>
        ''' Opens the file that the connection string's data source names. A missing file, or one
        ''' that is no database, fails here as it does with Jet.
        ''' </summary>
        Public Sub Open()
            Dim given As New Common.DbConnectionStringBuilder()
            given.ConnectionString = mConnectionString
            Dim wanted As New SqliteConnectionStringBuilder()
            wanted.DataSource = CStr(given("data source"))
            wanted.FailIfMissing = True
            Dim conn As New SqliteConnection(wanted.ConnectionString)
            Try
                conn.Open()
                Using probe As New SqliteCommand("SELECT count(*) FROM sqlite_master", conn)
                    probe.ExecuteScalar()
                End Using
            Catch
                conn.Dispose()
                Throw
            End Try
            Sqlite = conn
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
        End Sub
    End Class

    ' Values are bound to the ? markers in the order they were added; their names are not used.
    Public Class OleDbParameterCollection
        Friend Values As New List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Private mSql As String
        Private mConnection As OleDbConnection
        Private mParameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            mSql = cmdText
            mConnection = connection
        End Sub

        Public ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Private Function ToSqliteCommand() As SqliteCommand
            If mConnection Is Nothing OrElse mConnection.Sqlite Is Nothing Then
                Throw New InvalidOperationException("The connection is not open.")
            End If
            Dim cmd As New SqliteCommand(JetSql.ToSqlite(mSql), mConnection.Sqlite)
            For i As Integer = 0 To mParameters.Values.Count - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & (i + 1), mParameters.Values(i)))
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ToSqliteCommand()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Reads every row at once and lets the file go, so that other connections can write
        ''' while this reader is still open.
        ''' </summary>
        Public Function ExecuteReader() As OleDbDataReader
            Using cmd As SqliteCommand = ToSqliteCommand()
                Using rs As SqliteDataReader = cmd.ExecuteReader()
                    Dim names(rs.FieldCount - 1) As String
                    For i As Integer = 0 To rs.FieldCount - 1
                        names(i) = rs.GetName(i)
                    Next
                    Dim rows As New List(Of Object())
                    While rs.Read()
                        Dim row(rs.FieldCount - 1) As Object
                        rs.GetValues(row)
                        rows.Add(row)
                    End While
                    Return New OleDbDataReader(names, rows)
                End Using
            End Using
        End Function
    End Class

    Public Class OleDbDataReader
        Private mNames As String()
        Private mRows As List(Of Object())
        Private mIndex As Integer = -1
        Private mClosed As Boolean = False

        Friend Sub New(ByVal names As String(), ByVal rows As List(Of Object()))
            mNames = names
            mRows = rows
        End Sub

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return mRows.Count > 0
            End Get
        End Property

        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return mClosed
            End Get
        End Property

        Public Function Read() As Boolean
            If mClosed Then Throw New InvalidOperationException("The reader is closed.")
            mIndex += 1
            Return mIndex < mRows.Count
        End Function

        ' Names are matched without regard to case, as Jet does.
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                If mIndex < 0 OrElse mIndex >= mRows.Count Then Throw New InvalidOperationException("No current row.")
                For i As Integer = 0 To mNames.Length - 1
                    If String.Compare(mNames(i), name, True, CultureInfo.InvariantCulture) = 0 Then Return mRows(mIndex)(i)
                Next
                Throw New IndexOutOfRangeException(name)
            End Get
        End Property

        Public Sub Close()
            mClosed = True
        End Sub
    End Class

    ' Turns the Jet SQL that the files send into SQLite's.
    Friend NotInheritable Class JetSql
        Private Const Mark As Char = ChrW(1)

        Friend Shared Function ToSqlite(ByVal jet As String) As String
            ' Literals and bracketed names are set aside as numbered marks, so that the rewrites
            ' below see only the statement's own words.
            Dim kept As New List(Of String)
            Dim sql As New StringBuilder
            Dim markers As Integer = 0
            Dim i As Integer = 0
            While i < jet.Length
                Dim c As Char = jet(i)
                Dim token As String = Nothing
                Select Case c
                    Case """"c, "'"c
                        Dim text As New StringBuilder
                        i += 1
                        While i < jet.Length AndAlso Not (jet(i) = c AndAlso Not (i + 1 < jet.Length AndAlso jet(i + 1) = c))
                            If jet(i) = c Then i += 1
                            text.Append(jet(i))
                            i += 1
                        End While
                        token = "'" & text.ToString.Replace("'", "''") & "'"
                        i += 1
                    Case "["c
                        Dim close As Integer = jet.IndexOf("]"c, i)
                        token = jet.Substring(i, close - i + 1)
                        i = close + 1
                    Case "#"c
                        ' Jet reads #03/02/2026# as month/day/year.
                        Dim close As Integer = jet.IndexOf("#"c, i + 1)
                        Dim day As Date = Date.Parse(jet.Substring(i + 1, close - i - 1), CultureInfo.InvariantCulture)
                        token = "'" & day.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                        i = close + 1
                    Case "?"c
                        markers += 1
                        sql.Append("@p" & markers)
                        i += 1
                    Case Else
                        sql.Append(c)
                        i += 1
                End Select
                If token IsNot Nothing Then
                    kept.Add(token)
                    sql.Append(Mark & (kept.Count - 1) & Mark)
                End If
            End While

            Dim result As String = Regex.Replace(sql.ToString, "^\s*DELETE\s+\*\s+FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)

            ' UPDATE a INNER JOIN b ON ... SET a.x = ... WHERE ... updates the rows of a that the
            ' join and the WHERE select.
            Dim joined As Match = Regex.Match(result, "^\s*UPDATE\s+(?<t>\S+)\s+(?<join>(INNER|LEFT)\s+JOIN\s.+?)\s+SET\s+(?<set>.+?)(\s+WHERE\s+(?<where>.+?))?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If joined.Success Then
                Dim table As String = joined.Groups("t").Value
                Dim assignments As String = Regex.Replace(joined.Groups("set").Value, "(^|,)\s*" & Regex.Escape(table) & "\.", "$1 ")
                result = "UPDATE " & table & " SET " & assignments & " WHERE rowid IN (SELECT " & table & ".rowid FROM " & table & " " & joined.Groups("join").Value
                If joined.Groups("where").Success Then result &= " WHERE " & joined.Groups("where").Value
                result &= ")"
            End If

            Return Regex.Replace(result, Mark & "(\d+)" & Mark, Function(m As Match) kept(CInt(m.Groups(1).Value)))
        End Function
    End Class

End Namespace
