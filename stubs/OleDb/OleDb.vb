' Stand-in for System.Data.OleDb with the Jet (Access) provider, a Windows DLL that is not to be
' had here. It holds just the members that RainbowCart calls, is compiled into RainbowCart (a type
' of the project's own wins over the one in System.Data), and hands on to SQLite through
' Mono.Data.Sqlite. It gives the code the Jet behaviour it relies on: "top N" (also in a
' parenthesised sub-select), "now" and "now()", #date# literals, parameters bound by position
' whatever their names, text bound to a date or number column stored as a date or number (text
' that does not convert makes the command fail, as Jet's "Data type mismatch" does), and "\" in
' the Data Source path. Text columns compare without case through the schema (COLLATE NOCASE);
' WAL and a busy timeout let a reader stay open while others write.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim source As String = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Inner = New SqliteConnection("Data Source=" & source.Replace("\"c, IO.Path.DirectorySeparatorChar) & ";Default Timeout=30;Journal Mode=Wal")
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Inner.BeginTransaction())
        End Function
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(ByVal inner As SqliteTransaction)
            Me.Inner = inner
        End Sub

        Public Sub Commit()
            Inner.Commit()
        End Sub

        Public Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly sql As String
        Private ReadOnly connection As OleDbConnection
        Public ReadOnly Parameters As New OleDbParameterCollection
        Public Transaction As OleDbTransaction

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Me.sql = sql
            Me.connection = connection
        End Sub

        Public Function ExecuteReader(Optional ByVal behavior As CommandBehavior = CommandBehavior.Default) As OleDbDataReader
            Return New OleDbDataReader(Build().ExecuteReader(behavior))
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Build().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Build().ExecuteScalar()
        End Function

        Private Function Build() As SqliteCommand
            Dim cmd As New SqliteCommand(JetSql.Translate(sql), connection.Inner)
            If Transaction IsNot Nothing Then cmd.Transaction = Transaction.Inner
            Dim types As New List(Of String)
            If Parameters.Values.Count > 0 Then types = JetSql.TargetTypes(sql, connection.Inner)
            For i As Integer = 0 To Parameters.Values.Count - 1
                Dim value As Object = Parameters.Values(i), d As DateTime, n As Double
                Dim target As String = If(i < types.Count, types(i), "")
                ' Jet stores text bound to a date or number column as a date or number, and refuses
                ' text that does not convert; SQLite would keep the text.
                If TypeOf value Is String AndAlso target = "DATETIME" Then
                    If Not DateTime.TryParse(CStr(value), d) Then Throw New InvalidCastException(JetSql.Mismatch)
                    value = d
                ElseIf TypeOf value Is String AndAlso JetSql.NumberTypes.Contains(target) Then
                    If Not Double.TryParse(CStr(value), n) Then Throw New InvalidCastException(JetSql.Mismatch)
                    value = n
                End If
                cmd.Parameters.AddWithValue("@p" & i, JetSql.ToSqlite(value))
            Next
            Return cmd
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly inner As SqliteDataReader

        Friend Sub New(ByVal inner As SqliteDataReader)
            Me.inner = inner
        End Sub

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return inner.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return inner.Read()
        End Function

        Public Sub Close()
            inner.Close()
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Item(inner.GetOrdinal(name))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Try
                    Return inner.GetValue(index)
                Catch ex As FormatException
                    ' A date that was written as text in another form than SQLite's own.
                    Return DateTime.Parse(inner.GetString(index))
                End Try
            End Get
        End Property
    End Class

    ''' <summary>Rewrites Jet SQL for SQLite, leaving quoted text as it is.</summary>
    Friend Module JetSql
        Private Const SqliteNow As String = "datetime('now','localtime')"

        Friend Function Translate(ByVal sql As String) As String
            Dim masked As String = Mask(sql)
            ' "select [distinct] top N" becomes "limit N" at the end of that select.
            Dim m As Match = Regex.Match(masked, "\bselect\s+(distinct\s+)?(top\s+(\d+)\s+)", RegexOptions.IgnoreCase)
            Do While m.Success
                Dim depth As Integer = 0, stop_ As Integer = masked.Length
                For i As Integer = m.Index To masked.Length - 1
                    If masked(i) = "("c Then depth += 1
                    If masked(i) = ")"c Then depth -= 1
                    If depth < 0 Then stop_ = i : Exit For
                Next
                Dim limit As String = " limit " & m.Groups(3).Value & " "
                Dim g As Group = m.Groups(2)
                sql = sql.Substring(0, g.Index) & sql.Substring(g.Index + g.Length, stop_ - g.Index - g.Length) & limit & sql.Substring(stop_)
                masked = masked.Substring(0, g.Index) & masked.Substring(g.Index + g.Length, stop_ - g.Index - g.Length) & limit & masked.Substring(stop_)
                m = Regex.Match(masked, "\bselect\s+(distinct\s+)?(top\s+(\d+)\s+)", RegexOptions.IgnoreCase)
            Loop
            ' From the right, so that earlier positions stay valid; parameters are numbered from the left.
            Dim matches As MatchCollection = Regex.Matches(masked, "\bnow\b(\s*\(\s*\))?|#[^#]*#|@\w+|\?", RegexOptions.IgnoreCase)
            For i As Integer = matches.Count - 1 To 0 Step -1
                Dim t As Match = matches(i)
                Dim value As String
                If t.Value.StartsWith("#") Then
                    value = "'" & ToSqlite(DateTime.Parse(sql.Substring(t.Index + 1, t.Length - 2))) & "'"
                ElseIf t.Value.StartsWith("@") OrElse t.Value = "?" Then
                    value = "@p" & Regex.Matches(masked.Substring(0, t.Index), "@\w+|\?").Count
                Else
                    value = SqliteNow
                End If
                sql = sql.Substring(0, t.Index) & value & sql.Substring(t.Index + t.Length)
            Next
            Return sql
        End Function

        Friend Const Mismatch As String = "Data type mismatch in criteria expression."
        Friend ReadOnly NumberTypes() As String = {"INTEGER", "CURRENCY", "DOUBLE"}

        ''' <summary>For each parameter of an insert or update, by position, the declared type of the column it is bound to.</summary>
        Friend Function TargetTypes(ByVal sql As String, ByVal cn As SqliteConnection) As List(Of String)
            Dim masked As String = Mask(sql), columns As New List(Of String), result As New List(Of String)
            Dim m As Match = Regex.Match(masked, "^\s*insert\s+into\s+\[?(\w+)\]?\s*\(([^)]*)\)\s*values\s*\(([^)]*)\)", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim names() As String = m.Groups(2).Value.Split(","c), values() As String = m.Groups(3).Value.Split(","c)
                For i As Integer = 0 To Math.Min(names.Length, values.Length) - 1
                    If Regex.IsMatch(values(i), "^\s*(@\w+|\?)\s*$") Then columns.Add(names(i).Trim(" "c, "["c, "]"c))
                Next
            Else
                m = Regex.Match(masked, "^\s*update\s+\[?(\w+)", RegexOptions.IgnoreCase)
                If Not m.Success Then Return result
                For Each a As Match In Regex.Matches(masked, "(?:\[?(\w+)\]?\s*=\s*)?(@\w+|\?)")
                    columns.Add(a.Groups(1).Value)
                Next
            End If
            If columns.Count = 0 Then Return result
            Dim types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using info As New SqliteCommand("pragma table_info(" & m.Groups(1).Value & ")", cn), r As SqliteDataReader = info.ExecuteReader()
                While r.Read()
                    types(CStr(r("name"))) = CStr(r("type")).ToUpperInvariant()
                End While
            End Using
            For Each c As String In columns
                result.Add(If(types.ContainsKey(c), types(c), ""))
            Next
            Return result
        End Function

        ''' <summary>The SQL with the inside of each quoted text blanked out.</summary>
        Private Function Mask(ByVal sql As String) As String
            Dim chars() As Char = sql.ToCharArray()
            Dim quote As Char = Nothing
            For i As Integer = 0 To chars.Length - 1
                If quote = Nothing Then
                    If chars(i) = "'"c OrElse chars(i) = """"c Then quote = chars(i)
                ElseIf chars(i) = quote Then
                    quote = Nothing
                Else
                    chars(i) = "_"c
                End If
            Next
            Return New String(chars)
        End Function

        ''' <summary>Jet takes dates and Yes/No as such; SQLite keeps them as text and 1/0.</summary>
        Friend Function ToSqlite(ByVal value As Object) As Object
            If TypeOf value Is DateTime Then Return CType(value, DateTime).ToString("yyyy-MM-dd HH:mm:ss")
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            If value Is Nothing Then Return DBNull.Value
            Return value
        End Function
    End Module
End Namespace
