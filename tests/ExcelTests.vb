' Import and export through the control, with the file dialog and the message boxes answered here
Public Class ExcelTests

    ''' <summary>
    ''' The 47 column names in template order; by index, column 8 is FA_ACQDATE, 9 is FA_ACQCOST and
    ''' 39 is FA_ID, the positions the assertions below read.
    ''' </summary>
    Private Shared ReadOnly Headings As String() = ("FA_TAG,FA_DESC,FA_MODEL,GRP_CODE,LOC_CODE,COST_NO,CUSTD_CODE,VEND_CODE,FA_ACQDATE,FA_ACQCOST,FA_PURC,FA_BOOKRATE,SRV_ID," &
        "SRV_NEXT,SRV_CONTRACT,SRV_WRTY,PRIVATE_USE,DEPR_MTH,DEPR_RATE,DEPR_RESIDU,DEPR_OWDV,TAX_MTH,TAX_RATE,TAX_RESIDU,TAX_OWDV,FA_LIFE,TRAN_DATE,TRAN_STATUS,TRAN_TYPE," &
        "CLASS_CODE,FA_OLDID,STATUS,USER_ID,LAST_UPD,DRCR,AC_NO,DESCR,FA_PURCDATE,FA_LIFEMTH,FA_ID,SERIALNO,PICFILE,BARCODE,BRAND,COLOR,CONDITION,MANUFACTURER").Split(","c)

    Private ReadOnly control As New InteropWSDLBririlia
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own folder. The folder
    ''' path ends in a separator, so file names are appended with plain concatenation.
    ''' </summary>
    Private ReadOnly database As String = NewFolder()
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        ' Copies every file of the sampledb folder beside the test binaries into this folder.
        ' Tests can then delete or fill ImportAsset.txt without touching the originals.
        For Each table As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sampledb"))
            File.Copy(table, database & Path.GetFileName(table))
        Next
    End Sub

    ' A sheet of the given headings and rows; a date or number column gets a fitting value unless given
    Private Function Sheet(ByVal headings As String(), ParamArray rows As String()()) As String
        Dim lines As New List(Of String) From {String.Join(",", headings)}
        For Each row As String() In rows
            ' A missing cell is filled by heading: names ending DATE, SRV_NEXT, SRV_WRTY and
            ' LAST_UPD get a fixed date, and every other column gets 7. For example, {"T-1"} gets
            ' FA_MODEL 7 and a date in FA_ACQDATE. Cells are joined with bare commas, so a cell
            ' that holds a comma must arrive already quoted.
            lines.Add(String.Join(",", headings.Select(Function(h, i) If(i < row.Length, row(i), If(h Like "*DATE" OrElse h Like "SRV_[NW]*" OrElse h = "LAST_UPD", "03/15/2022", "7")))))
        Next
        ' The sheet always goes to assets.csv, so a second call in one test overwrites the first.
        Dim file As String = database & "assets.csv"
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ' Calls the import while a timer picks the file in the dialog and answers each message box (Mono's)
    Private Function Import(ByVal file As String) As String
        ' The ticks fire while the import waits in its dialog, so the dialog and any message boxes
        ' get answered without a user.
        Dim answerer As New Timer With {.Interval = 100}
        AddHandler answerer.Tick, Sub() Answer(file)
        answerer.Start()
        Try
            ' The control gets the database folder, not the sheet. The sheet path reaches it only
            ' through the dialog, and the tests expect that path back on success and an empty
            ' string on failure.
            Return control.ImportExcelData(database)
        Finally
            ' Disposing in Finally stops the answerer even when the import throws, so no stray
            ' tick clicks through another test's forms.
            answerer.Dispose()
        End Try
    End Function

    Private Sub Answer(ByVal file As String)
        ' ToArray takes a snapshot because clicking a button closes its form and changes OpenForms
        ' during the loop.
        For Each form As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If form.Text = "Open" Then
                ' The exact type check skips ComboBox subclasses, so the path goes into the last
                ' plain ComboBox on the form.
                All(form).OfType(Of ComboBox).Last(Function(c) c.GetType() Is GetType(ComboBox)).Text = file
                All(form).OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
            ElseIf form.GetType().Name = "MessageBoxForm" Then
                ' The text is read from a private field and stored, so a test can assert on it
                ' after the import has returned.
                messages.Add(CStr(form.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form)))
                CType(form.AcceptButton, Button).PerformClick()
            End If
        Next
    End Sub

    Private Shared Function All(ByVal parent As Control) As IEnumerable(Of Control)
        ' Depth-first walk that yields each child before that child's own descendants.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    Private Function ImportedRows() As String()
        ' Skip(1) drops the header line; the remaining lines are tab-separated rows.
        Return File.ReadAllLines(database & "ImportAsset.txt").Skip(1).ToArray()
    End Function

    <Fact>
    Public Sub ImportsTheSheetsRowsIntoImportAsset()
        ' The second description is pre-quoted because it contains a comma; the first carries an
        ' apostrophe.
        Dim file As String = Sheet(Headings, {"T-1", "O'Brien desk"}, {"T-2", """Chair, red"""})
        Assert.Equal(file, Import(file))
        Dim rows As String()() = ImportedRows().Select(Function(r) r.Split(ControlChars.Tab)).ToArray()
        Assert.Equal({"T-1", "T-2"}, rows.Select(Function(r) r(0)))
        Assert.Equal({"O'Brien desk", "Chair, red"}, rows.Select(Function(r) r(1)))
        ' The sheet's month/day/year date comes back in year-month-day form, and the filler 7
        ' lands in FA_ACQCOST.
        Assert.Equal("2022-03-15", rows(0)(8))
        Assert.Equal("7", rows(0)(9))
    End Sub

    <Fact>
    Public Sub RefusesASheetWithOtherHeadings()
        ' The same names in reverse order are refused, so the check covers order as well as names.
        Dim file As String = Sheet(Headings.Reverse().ToArray(), {"T-1"})
        Assert.Equal("", Import(file))
        Assert.Contains("Applications can not find template format to import data from Excel files you choose.", messages)
        Assert.Empty(ImportedRows())
    End Sub

    <Fact>
    Public Sub ARowWithAnEmptyDateStopsTheImport()
        ' T-2 fills columns 0 to 7 and leaves FA_ACQDATE, at index 8, empty. T-1 before it stays
        ' imported and T-3 after it never arrives.
        Dim file As String = Sheet(Headings, {"T-1"}, {"T-2", "desk", "m", "g", "l", "c", "u", "v", ""}, {"T-3"})
        Assert.Equal("", Import(file))
        Assert.Contains("There was a problem during the import process FA TAG 'T-2'." & vbCrLf & "Import process canceled", messages)
        Assert.Equal({"T-1"}, ImportedRows().Select(Function(r) r.Split(ControlChars.Tab)(0)))
    End Sub

    <Fact>
    Public Sub AnImportThatFailsClosesTheWorkbook()
        Dim file As String = Sheet(Headings, {"T-1"})
        IO.File.Delete(database & "ImportAsset.txt")
        Assert.Equal("", Import(file))
        Assert.Contains("File 'ImportAsset.dbf' does not exist.", messages)
        ' Appending throws if the workbook still holds the sheet open, so reaching the end shows
        ' it was released.
        IO.File.AppendAllText(file, "")
    End Sub

    <Fact>
    Public Sub ExportsTheFirstTenAssetsToAVisibleSheet()
        Assert.Equal("", control.ExportExcel(database))
        ' Single fails if an earlier test left a window with this title open.
        Dim window As Form = Application.OpenForms.Cast(Of Form).Single(Function(f) f.Text = "ImportTemplate - Excel")
        Try
            Dim grid As DataGridView = CType(window.Controls(0), DataGridView)
            ' Row 0 of the grid holds the headings, and each later row holds one asset.
            Assert.Equal(Headings, Enumerable.Range(0, 47).Select(Function(c) CStr(grid(c, 0).Value)))
            ' FA_ID of the rows after the header must run 0001 to 0010, with no more rows.
            Assert.Equal(Enumerable.Range(1, 10).Select(Function(i) i.ToString("0000")), Enumerable.Range(1, grid.RowCount - 1).Select(Function(r) CStr(grid(39, r).Value)))
            Assert.Equal(Today, CDate(grid(8, 2).Value).Date)
            Assert.Equal(#3/10/2021#, CDate(grid(8, 3).Value))
        Finally
            ' Closing in Finally keeps this window out of later OpenForms scans.
            window.Close()
        End Try
    End Sub

End Class
