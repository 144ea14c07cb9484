' Stand-in for System.Data.OleDb with the Visual FoxPro provider (VFPOLEDB), which Mono and this
' machine lack. A table is a text file <table>.txt in the connection's Data Source folder: a first
' line of "name:type" columns (C character, N numeric, D date), then one row a line, tab between values.
' It runs the SQL that the control writes: delete from T; INSERT INTO T VALUES(...);
' select top N <columns> FROM T order by <column>.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Folder As String

        Public Sub New(ByVal connectionString As String)
            For Each part As String In connectionString.Split(";"c)
                Dim pair As String() = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso pair(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then Folder = pair(1).Trim()
            Next
        End Sub

        Public Sub Open()
            If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException("Invalid path or file name: " & Folder)
        End Sub

        ''' <summary>
        ''' Close does nothing here, and commands read and write the table files whether or not Open
        ''' was called. With System.Data.OleDb, a command on a connection that is not open throws
        ''' InvalidOperationException.
        ''' </summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property Connection As OleDbConnection
        Public Property CommandText As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            CommandText = sql
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Dim m As Match = Regex.Match(CommandText, "^\s*delete\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase)
            If m.Success Then
                Dim table As Table = Table.Load(Connection, m.Groups(1).Value)
                Dim count As Integer = table.Rows.Count
                table.Rows.Clear()
                table.Save()
                Return count
            End If
            m = Regex.Match(CommandText, "^\s*insert\s+into\s+(\w+)\s+values\s*\((.*)\)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                Dim table As Table = Table.Load(Connection, m.Groups(1).Value)
                Dim values As List(Of Object) = ParseValues(m.Groups(2).Value)
                If values.Count <> table.Columns.Length Then Throw New InvalidOperationException("Function argument value, type, or count is invalid.")
                table.Rows.Add(values.Select(Function(v, i) table.Convert(i, v)).ToArray())
                table.Save()
                Return 1
            End If
            Throw New InvalidOperationException("Command contains unrecognized phrase/keyword.")
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim m As Match = Regex.Match(CommandText, "^\s*select\s+(?:top\s+(\d+)\s+)?(.*?)\s+from\s+(\w+)(?:\s+order\s+by\s+(\w+))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New InvalidOperationException("Command contains unrecognized phrase/keyword.")
            Dim table As Table = Table.Load(Connection, m.Groups(3).Value)
            Dim rows As IEnumerable(Of Object()) = table.Rows
            If m.Groups(4).Success Then
                Dim order As Integer = table.IndexOf(m.Groups(4).Value)
                rows = rows.OrderBy(Function(r) r(order))
            End If
            If m.Groups(1).Success Then rows = rows.Take(Integer.Parse(m.Groups(1).Value))
            Dim names As String() = m.Groups(2).Value.Split(","c).Select(Function(n) n.Trim()).ToArray()
            Dim indexes As Integer() = names.Select(Function(n) table.IndexOf(n)).ToArray()
            Return New OleDbDataReader(names, rows.Select(Function(r) indexes.Select(Function(i) r(i)).ToArray()).ToList())
        End Function

        ' The literals of a VALUES list: 'text' or "text" (joined with +), numbers, date(yyyy, MM, dd)
        Private Shared Function ParseValues(ByVal list As String) As List(Of Object)
            Dim values As New List(Of Object)
            For Each m As Match In Regex.Matches(list, "\G\s*(?:(?<text>(?:'[^']*'|""[^""]*"")(?:\s*\+\s*(?:'[^']*'|""[^""]*""))*)|date\(\s*(?<y>\d+)\s*,\s*(?<m>\d+)\s*,\s*(?<d>\d+)\s*\)|(?<num>[-+]?[\d.]+))\s*(?:,|$)", RegexOptions.IgnoreCase)
                If m.Groups("text").Success Then
                    values.Add(String.Concat(Regex.Matches(m.Groups("text").Value, "'([^']*)'|""([^""]*)""").Cast(Of Match).Select(Function(p) p.Groups(1).Value & p.Groups(2).Value)))
                ElseIf m.Groups("y").Success Then
                    values.Add(New Date(CInt(m.Groups("y").Value), CInt(m.Groups("m").Value), CInt(m.Groups("d").Value)))
                Else
                    values.Add(Decimal.Parse(m.Groups("num").Value, CultureInfo.InvariantCulture))
                End If
            Next
            Return values
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' This reader has no Close or Dispose and holds nothing open, while the library's reader keeps
    ''' its connection busy until it is closed.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly names As String()
        Private ReadOnly rows As List(Of Object())
        Private current As Integer = -1

        Friend Sub New(ByVal names As String(), ByVal rows As List(Of Object()))
            Me.names = names
            Me.rows = rows
        End Sub

        Public Function Read() As Boolean
            current += 1
            Return current < rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Dim index As Integer = Array.FindIndex(names, Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
                If index < 0 Then Throw New IndexOutOfRangeException(name)
                ' Before the first Read or after the last one, this fails with the list's
                ' ArgumentOutOfRangeException, whereas the library throws
                ' InvalidOperationException because no row is there.
                Return rows(current)(index)
            End Get
        End Property
    End Class

    Friend Class Table
        Public Path As String
        Public Columns As String()
        Public Types As Char()
        Public Rows As New List(Of Object())

        Public Shared Function Load(ByVal connection As OleDbConnection, ByVal name As String) As Table
            Dim table As New Table With {.Path = IO.Path.Combine(connection.Folder, name & ".txt")}
            If Not File.Exists(table.Path) Then Throw New FileNotFoundException("File '" & name & ".dbf' does not exist.", table.Path)
            Dim lines As String() = File.ReadAllLines(table.Path)
            Dim heads As String() = lines(0).Split(ControlChars.Tab)
            table.Columns = heads.Select(Function(h) h.Split(":"c)(0)).ToArray()
            table.Types = heads.Select(Function(h) Char.ToUpperInvariant(h.Split(":"c)(1)(0))).ToArray()
            For Each line As String In lines.Skip(1).Where(Function(l) l <> "")
                table.Rows.Add(line.Split(ControlChars.Tab).Select(Function(v, i) table.Convert(i, v)).ToArray())
            Next
            Return table
        End Function

        Public Function IndexOf(ByVal column As String) As Integer
            Dim index As Integer = Array.FindIndex(Columns, Function(c) c.Equals(column, StringComparison.OrdinalIgnoreCase))
            If index < 0 Then Throw New InvalidOperationException("SQL: Column '" & column.ToUpperInvariant() & "' is not found.")
            Return index
        End Function

        ' A value as the column's type holds it: String, Decimal or Date
        Public Function Convert(ByVal column As Integer, ByVal value As Object) As Object
            Dim text As String = If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd"), System.Convert.ToString(value, CultureInfo.InvariantCulture))
            Select Case Types(column)
                Case "N"c
                    Return If(text = "", 0D, Decimal.Parse(text, CultureInfo.InvariantCulture))
                Case "D"c
                    Return If(text = "", Date.MinValue, Date.Parse(text, CultureInfo.InvariantCulture))
                Case Else
                    If TypeOf value Is Decimal OrElse TypeOf value Is Date Then Throw New InvalidOperationException("Data type mismatch.")
                    Return text
            End Select
        End Function

        Public Sub Save()
            Dim lines As New List(Of String) From {String.Join(ControlChars.Tab, Columns.Select(Function(c, i) c & ":" & Types(i)))}
            For Each row As Object() In Rows
                lines.Add(String.Join(ControlChars.Tab, row.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), System.Convert.ToString(v, CultureInfo.InvariantCulture)))))
            Next
            File.WriteAllLines(Path, lines)
        End Sub
    End Class

End Namespace
