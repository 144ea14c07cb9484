' Stand-in for Excel and its interop types (Microsoft.Office.Interop.Excel): Excel is a host program
' that can't be had here. A workbook is a CSV file of one sheet; an empty cell's Value is Nothing.
' A visible Application shows its active sheet's cells in a window; formatting is kept as values.
' As in Excel, an open workbook holds its file: others may read it but not write it until it is closed.
Imports System.Collections

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
    End Enum

    Public Enum XlVAlign
        xlVAlignCenter = -4108
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
    End Enum

    Public Class Application
        ''' <summary>
        ''' Only stored here, while Excel uses it to suppress prompts such as the one asking to save
        ''' changes.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Workbooks As Workbooks
        Friend ShownSheet As Worksheet
        Private window As Form
        Private grid As DataGridView

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public Property Visible As Boolean
            Get
                Return window IsNot Nothing AndAlso window.Visible
            End Get
            Set(ByVal value As Boolean)
                If value AndAlso window Is Nothing Then
                    window = New Form With {.Text = "Excel", .Width = 800, .Height = 400}
                    grid = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False}
                    window.Controls.Add(grid)
                    AddHandler window.FormClosed, Sub() window = Nothing
                    If ShownSheet IsNot Nothing Then Show(ShownSheet)
                End If
                If window IsNot Nothing Then window.Visible = value
            End Set
        End Property

        Public Sub Quit()
            ' Here Quit only closes the window: workbooks stay open and keep holding their files,
            ' whereas Excel's Quit ends the program.
            If window IsNot Nothing Then window.Close()
        End Sub

        ' The window shows this sheet's cells from now on
        Friend Sub Show(ByVal sheet As Worksheet)
            ShownSheet = sheet
            If window Is Nothing Then Return
            window.Text = sheet.Name & " - Excel"
            grid.Rows.Clear()
            grid.ColumnCount = 0
            For Each cell In sheet.Values
                Changed(sheet, cell.Key.Item1, cell.Key.Item2, cell.Value)
            Next
        End Sub

        Friend Sub Changed(ByVal sheet As Worksheet, ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
            If window Is Nothing OrElse sheet IsNot ShownSheet Then Return
            If grid.ColumnCount < column Then grid.ColumnCount = column
            If grid.RowCount < row Then grid.RowCount = row
            grid(column - 1, row - 1).Value = value
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Workbooks
        Private ReadOnly app As Application
        Private ReadOnly books As New List(Of Workbook)

        Friend Sub New(ByVal app As Application)
            Me.app = app
        End Sub

        Public Function Add() As Workbook
            Dim book As New Workbook(app, Nothing)
            book.Sheets.Add(Nothing)
            books.Add(book)
            Return book
        End Function

        Public Function Open(ByVal path As String) As Workbook
            Dim book As New Workbook(app, path)
            Dim sheet As Worksheet = CType(book.Sheets.Add(Nothing), Worksheet)
            sheet.Name = IO.Path.GetFileNameWithoutExtension(path)
            Dim row As Integer = 0
            For Each line As String In File.ReadAllLines(path)
                row += 1
                Dim column As Integer = 0
                For Each field As String In ReadCsvLine(line)
                    column += 1
                    If field <> "" Then sheet.SetValue(row, column, field)
                Next
            Next
            book.Hold()
            books.Add(book)
            Return book
        End Function

        Public Sub Close()
            For Each book As Workbook In books.ToArray()
                book.Close()
            Next
        End Sub

        Friend Sub Remove(ByVal book As Workbook)
            books.Remove(book)
        End Sub

        Private Shared Function ReadCsvLine(ByVal line As String) As List(Of String)
            Dim fields As New List(Of String)
            Dim field As New Text.StringBuilder
            Dim quoted As Boolean = False
            For i As Integer = 0 To line.Length - 1
                Dim c As Char = line(i)
                If quoted Then
                    If c = """"c AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        field.Append(c)
                        i += 1
                    ElseIf c = """"c Then
                        quoted = False
                    Else
                        field.Append(c)
                    End If
                ElseIf c = """"c Then
                    quoted = True
                ElseIf c = ","c Then
                    fields.Add(field.ToString())
                    field.Clear()
                Else
                    field.Append(c)
                End If
            Next
            fields.Add(field.ToString())
            Return fields
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly App As Application
        Private ReadOnly path As String
        Private held As FileStream
        Public Property Saved As Boolean
        Public ReadOnly Property Worksheets As Sheets

        Friend Sub New(ByVal app As Application, ByVal path As String)
            Me.App = app
            Me.path = path
            Worksheets = New Sheets(Me)
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        ' Writes the first sheet back to the workbook's CSV file
        Public Sub Save()
            ' Excel saves every sheet of the workbook, but here only the first one is written, as
            ' CSV.
            Dim sheet As Worksheet = CType(Worksheets(1), Worksheet)
            Dim rows As Integer = If(sheet.Values.Count = 0, 0, sheet.Values.Keys.Max(Function(k) k.Item1))
            Dim columns As Integer = If(sheet.Values.Count = 0, 0, sheet.Values.Keys.Max(Function(k) k.Item2))
            Dim lines As New List(Of String)
            For r As Integer = 1 To rows
                Dim fields As New List(Of String)
                For c As Integer = 1 To columns
                    Dim text As String = Convert.ToString(sheet.GetValue(r, c))
                    fields.Add(If(text.IndexOfAny(New Char() {","c, """"c}) >= 0, """" & text.Replace("""", """""") & """", text))
                Next
                lines.Add(String.Join(",", fields))
            Next
            held.Dispose()
            File.WriteAllLines(path, lines)
            Hold()
            Saved = True
        End Sub

        Public Sub Close()
            If held IsNot Nothing Then held.Dispose()
            App.Workbooks.Remove(Me)
        End Sub

        Friend Sub Hold()
            held = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly book As Workbook
        Private ReadOnly list As New List(Of Worksheet)

        Friend Sub New(ByVal book As Workbook)
            Me.book = book
        End Sub

        ' By number from 1, or by name
        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                If TypeOf index Is String Then Return list.First(Function(s) s.Name.Equals(CStr(index), StringComparison.OrdinalIgnoreCase))
                Return list(CInt(index) - 1)
            End Get
        End Property

        ' A new sheet before the given one, or last
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Object
            Dim sheet As New Worksheet(book) With {.Name = "Sheet" & (list.Count + 1)}
            ' After, Count and Type are ignored, and without Before the sheet goes last, whereas
            ' Excel then inserts it before the active sheet.
            Dim at As Integer = If(TypeOf Before Is Worksheet, list.IndexOf(CType(Before, Worksheet)), list.Count)
            list.Insert(at, sheet)
            Return sheet
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Friend ReadOnly Values As New Dictionary(Of Tuple(Of Integer, Integer), Object)
        Public Property Name As String

        Friend Sub New(ByVal book As Workbook)
            Me.Book = book
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, Integer.MaxValue, Integer.MaxValue)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells
            End Get
        End Property

        ' Between two cells named as "A1"
        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                ' Only a single cell such as "B3" is read from Cell1, whereas Excel also accepts a
                ' whole reference such as "A1:C3" there.
                Dim first As Tuple(Of Integer, Integer) = Address(CStr(Cell1))
                Dim last As Tuple(Of Integer, Integer) = Address(CStr(If(Cell2, Cell1)))
                Return New Range(Me, first.Item1, first.Item2, last.Item1, last.Item2)
            End Get
        End Property

        Public Sub [Select]()
            Book.App.Show(Me)
        End Sub

        Friend Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object
            Dim value As Object = Nothing
            Values.TryGetValue(Tuple.Create(row, column), value)
            Return value
        End Function

        Friend Sub SetValue(ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
            If value Is Nothing Then Values.Remove(Tuple.Create(row, column)) Else Values(Tuple.Create(row, column)) = value
            Book.App.Changed(Me, row, column, value)
        End Sub

        Private Shared Function Address(ByVal name As String) As Tuple(Of Integer, Integer)
            Dim column As Integer = 0
            Dim i As Integer = 0
            Do While Char.IsLetter(name(i))
                column = column * 26 + (AscW(Char.ToUpperInvariant(name(i))) - AscW("A"c) + 1)
                i += 1
            Loop
            Return Tuple.Create(CInt(name.Substring(i)), column)
        End Function
    End Class

    Public Class Range
        Private ReadOnly sheet As Worksheet
        Private ReadOnly row1, column1, row2, column2 As Integer
        ''' <summary>
        ''' Every Cells, Range or Item call makes a new Range holding its own formatting. So
        ''' formatting set through one is not seen through another for the same cells, unlike Excel,
        ''' where formatting belongs to the cells.
        ''' </summary>
        Private ReadOnly edges As New Dictionary(Of XlBordersIndex, Border)
        Public ReadOnly Property Interior As New Interior
        Public ReadOnly Property Font As New Font
        Public Property VerticalAlignment As Object
        Public Property HorizontalAlignment As Object
        Public Property AutoFitted As Boolean

        Friend Sub New(ByVal sheet As Worksheet, ByVal row1 As Integer, ByVal column1 As Integer, ByVal row2 As Integer, ByVal column2 As Integer)
            Me.sheet = sheet
            Me.row1 = row1
            Me.column1 = column1
            Me.row2 = row2
            Me.column2 = column2
        End Sub

        ' The cell at a row and column counted from the range's first cell; setting it sets its value
        Default Public Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object
            Get
                Dim row As Integer = row1 + CInt(RowIndex) - 1
                Dim column As Integer = column1 + CInt(ColumnIndex) - 1
                Return New Range(sheet, row, column, row, column)
            End Get
            Set(ByVal value As Object)
                sheet.SetValue(row1 + CInt(RowIndex) - 1, column1 + CInt(ColumnIndex) - 1, value)
            End Set
        End Property

        ' The first cell's value; setting it fills the range
        Public Property Value As Object
            Get
                ' Excel returns a two-dimensional array for a range of several cells, but here it
                ' is always the first cell's value.
                Return sheet.GetValue(row1, column1)
            End Get
            Set(ByVal v As Object)
                For r As Integer = row1 To row2
                    For c As Integer = column1 To column2
                        sheet.SetValue(r, c, v)
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property Borders(ByVal index As XlBordersIndex) As Border
            Get
                If Not edges.ContainsKey(index) Then edges(index) = New Border
                Return edges(index)
            End Get
        End Property

        Public Function AutoFit() As Object
            ' Only sets a flag, which Excel's Range does not have, whereas Excel resizes the
            ' columns.
            AutoFitted = True
            Return True
        End Function
    End Class

    Public Class Border
        Public Property LineStyle As Object
        Public Property Weight As Object
    End Class

    Public Class Interior
        Public Property Color As Object
    End Class

    Public Class Font
        Public Property Bold As Object
    End Class

End Namespace
