Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports C1.Win.C1FlexGrid

Public Class ExcelTests
    ''' <summary>
    ''' A GUID in "N" form gives 32 hex digits with no separators, so every call names a new
    ''' workbook in the temp folder and no test reads a file another test wrote.
    ''' </summary>
    Private Shared Function TempFile() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
    End Function

    ''' <summary>Answers the save dialog with the path, then the "open file?" prompt with No, as a user would.</summary>
    Private Shared Function AnswerDialogs(ByVal path As String) As Process
        ' Each wait loop tries 150 times at 0.2 s, so about 30 s: first for a window titled Save
        ' As, then for the typed path to exist on disk. Only then come the 1.5 s pause and the n
        ' key that declines the prompt shown after saving. The script goes to bash -c inside
        ' double quotes, so neither the script nor the path may hold a double quote, and paths
        ' from TempFile have none.
        Dim script = "for i in $(seq 150); do xdotool search --name 'Save As' && break; sleep 0.2; done; sleep 0.5; " &
            "xdotool type --delay 30 '" & path & "'; xdotool key Return; " &
            "for i in $(seq 150); do [ -f '" & path & "' ] && break; sleep 0.2; done; sleep 1.5; xdotool key n; xdotool key Return"
        ' The process is returned without being awaited because the export that raises the dialog
        ' blocks the test thread, so the caller starts this first and waits on it afterwards.
        Return Process.Start(New ProcessStartInfo("bash", "-c """ & script & """") With {.UseShellExecute = False})
    End Function

    ''' <summary>
    ''' The columns give the export one of each case it is checked against: plain and typed text
    ''' columns, a hidden column (ID_sv), an image column (Anh), and two check-box columns, Chon
    ''' with no ValueType and Da_nop typed Boolean. AllowUserToAddRows is off, so Rows holds only
    ''' the two rows added below.
    ''' </summary>
    Private Shared Function MakeGrid() As DataGridView
        Dim grid As New DataGridView With {.Name = "dgvSinhVien", .AllowUserToAddRows = False}
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Ma_sv", .HeaderText = "Mã SV", .ValueType = GetType(String), .Width = 100})
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Chon", .HeaderText = "Chọn"})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "So_tc", .HeaderText = "Số TC", .ValueType = GetType(Integer), .Width = 60})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ID_sv", .Visible = False})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Hoc_phi", .HeaderText = "Học phí", .ValueType = GetType(Decimal)})
        grid.Columns.Add(New DataGridViewImageColumn With {.Name = "Anh"})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Ngay_sinh", .HeaderText = "Ngày sinh", .ValueType = GetType(DateTime)})
        grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Da_nop", .HeaderText = "Đã nộp", .ValueType = GetType(Boolean)})
        grid.Columns("So_tc").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grid.Columns("Ma_sv").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        grid.Columns("Da_nop").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' Values follow column order, and Nothing fills the image cell.
        grid.Rows.Add("SV01", True, 15, 1, 1234.5D, Nothing, New DateTime(2001, 3, 15), True)
        grid.Rows.Add("SV02", False, 20, 2, 3000D, Nothing, New DateTime(2002, 12, 1), False)
        Return grid
    End Function

    <Fact>
    Public Sub DataGridViewExportsVisibleColumnsSilently()
        Dim path = TempFile()
        Dim font As New Font("Arial", 14, FontStyle.Bold)
        Dim titles As New ArrayList From {New Xls_title("A1", "A1", "DANH SÁCH SINH VIÊN", font, Color.Black), New Xls_title("A2", "A2", "Năm học 2024", font, Color.Black)}
        Dim grid = MakeGrid()
        ' FileName1 gives the target, so no dialog opens; the titles go to rows 1 and 2 and the
        ' header to row 4.
        Call New ExportToExcel().ExportFromDataGridViewToExcel(grid, titles, 4, FileName1:=path)

        Using pack As New ExcelPackage(New IO.FileInfo(path))
            Dim ws = pack.Workbook.Worksheets("dgvSinhVien")
            ' Only Ma_sv, So_tc, Hoc_phi, Ngay_sinh and Da_nop reach the sheet, in columns A to E.
            ' Chon, the hidden ID_sv and the image column Anh are left out, and F4 stays empty.
            Assert.Equal({"Mã SV", "Số TC", "Học phí", "Ngày sinh", "Đã nộp", ""}, Enumerable.Range(1, 6).Select(Function(c) ws.Cells(4, c).Text).ToArray())
            ' True in the Boolean column Da_nop is written as X, and False, on the next line, as
            ' an empty cell.
            Assert.Equal({"SV01", "15", "1234.5", "X"}, {ws.Cells(5, 1).Text, ws.Cells(5, 2).Text, ws.Cells(5, 3).Text, ws.Cells(5, 5).Text})
            Assert.Equal({"SV02", "3000", ""}, {ws.Cells(6, 1).Text, ws.Cells(6, 3).Text, ws.Cells(6, 5).Text})
            ' The date is compared with the grid's own formatted text rather than a fixed string,
            ' so the check holds under any culture.
            Assert.Equal(grid.Rows(0).Cells("Ngay_sinh").EditedFormattedValue.ToString(), ws.Cells(5, 4).Text)
            ' The decimal column gets #,##0.00 for 1234.5 but #,##0 for the whole 3000 in row 6,
            ' so the export picks the number format per cell, not per column.
            Assert.Equal({"@", "#,##0", "#,##0.00", "#,##0", "dd/MM/yyyy"}, {ws.Cells(5, 1).Style.Numberformat.Format, ws.Cells(5, 2).Style.Numberformat.Format, ws.Cells(5, 3).Style.Numberformat.Format, ws.Cells(6, 3).Style.Numberformat.Format, ws.Cells(5, 4).Style.Numberformat.Format})
            Assert.Equal(ExcelHorizontalAlignment.Left, ws.Cells(5, 1).Style.HorizontalAlignment)
            Assert.Equal(ExcelHorizontalAlignment.Right, ws.Cells(5, 2).Style.HorizontalAlignment)
            Assert.Equal(ExcelHorizontalAlignment.Center, ws.Cells(5, 5).Style.HorizontalAlignment)
            Assert.Equal(15.0, ws.Column(1).Width, 1)
            Assert.True(ws.Cells(4, 1).Style.Font.Bold)
            Assert.Equal(ExcelBorderStyle.Thin, ws.Cells(6, 5).Style.Border.Bottom.Style)
            ' Each title is merged across the five exported columns, A to E, in its own row.
            Assert.Equal({"A1:E1", "A2:E2"}, ws.MergedCells.Cast(Of String).ToArray())
            Assert.Equal("DANH SÁCH SINH VIÊN", ws.Cells("A1").Text)
        End Using
        ' Reading back with header row 4 makes the header texts the column names and leaves only
        ' the two data rows.
        Dim titled = New ExportToExcel().GetDataTable(path, "dgvSinhVien", 4)
        Assert.Equal({"Mã SV", "Số TC", "Học phí", "Ngày sinh", "Đã nộp"}, titled.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({"SV01", "SV02"}, titled.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())

        ' With ExportField the column Names are written as row 1 and the header texts under them.
        ' Reading from row 1 therefore gives the Names as columns and Mã SV as the first data
        ' value.
        Call New ExportToExcel().ExportFromDataGridViewToExcel(grid, Nothing, 1, FileName1:=path, ExportField:=True)
        Dim dt = New ExportToExcel().GetDataTable(path, "dgvSinhVien", 1)
        Assert.Equal({"Ma_sv", "So_tc", "Hoc_phi", "Ngay_sinh", "Da_nop"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({"Mã SV", "SV01", "SV02"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub DataGridViewExportAsksWhereToSave()
        Dim path = TempFile()
        Dim answer = AnswerDialogs(path)
        Call New ExportToExcel().ExportFromDataGridViewToExcel(MakeGrid())
        answer.WaitForExit(30000)
        Dim dt = New ExportToExcel().GetDataTable(path, "dgvSinhVien", 1)
        ' Row 1 is the second grid row, and the column is found by its header text.
        Assert.Equal("SV02", dt.Rows(1)("Mã SV"))
    End Sub

    <Fact>
    Public Sub BitmapTitleBecomesAPicture()
        Dim path = TempFile()
        Dim logo As New Bitmap(40, 20)
        logo.SetResolution(96, 96) ' Mono's in-memory bitmaps have 0 dpi, from which EPPlus can't size a picture
        Dim titles As New ArrayList From {New Xls_title("B2", "B2", logo, New Font("Arial", 10), Color.Black)}
        Call New ExportToExcel().ExportFromDataGridViewToExcel(MakeGrid(), titles, 4, FileName1:=path)
        Using pack As New ExcelPackage(New IO.FileInfo(path))
            Dim pic = Assert.IsType(Of Drawing.ExcelPicture)(pack.Workbook.Worksheets(1).Drawings.Single())
            ' EPPlus counts drawing rows and columns from zero, so 1, 1 is cell B2, where the
            ' title placed the picture.
            Assert.Equal({1, 1}, {pic.From.Row, pic.From.Column})
        End Using
    End Sub

    <Fact>
    Public Sub FlexGridExportsMergedHeaderAndDataRows()
        Dim fg As New C1FlexGrid With {.Name = "fgDiem"}
        ' Two fixed rows make rows 0 and 1 the header and rows 2 to 4 the data. Column 3 is
        ' hidden, so columns 0, 1, 2 and 4 land in A, B, C and D.
        fg.Rows.Count = 5
        fg.Rows.Fixed = 2
        fg.Cols.Count = 5
        fg.Cols(0).WidthDisplay = 50
        fg.Cols(3).Visible = False
        fg.Cols(4).TextAlign = TextAlignEnum.CenterCenter
        fg.MergedRanges.Add(fg.GetCellRange(0, 0, 1, 0))
        fg.MergedRanges.Add(fg.GetCellRange(0, 1, 0, 2))
        ' Each merged range repeats its text in every cell it covers.
        For Each cell In {({0, 0, "STT"}), ({1, 0, "STT"}), ({0, 1, "Điểm"}), ({0, 2, "Điểm"}), ({1, 1, "TP1"}), ({1, 2, "TP2"}), ({0, 3, "Ẩn"}), ({0, 4, "Ngày thi"}), ({1, 4, "Ngày thi"})}
            fg(CInt(cell(0)), CInt(cell(1))) = cell(2)
        Next
        For r = 2 To 4
            fg(r, 0) = r - 1
            fg(r, 1) = 1000 * r
            fg(r, 2) = "0" & r
            fg(r, 3) = "x"
            fg(r, 4) = New DateTime(2024, 6, r)
        Next
        Dim path = TempFile()
        ' hei_rate scales data-row heights: the 22.5 checked below is 15 × 1.5, and only rows 5 to
        ' 7 get it.
        Dim export As New ExportToExcel With {.hei_rate = 1.5, .OfficeXP = False}
        Dim answer = AnswerDialogs(path)
        ' With header row 3 the fixed rows go to sheet rows 3 and 4, so the merge of rows 0–1 in
        ' column 0 becomes A3:A4 and grid rows 2 to 4 become rows 5 to 7.
        export.ExportFromC1flexgridToExcel(fg, New ArrayList From {New Xls_title("A1", "D1", "BẢNG ĐIỂM" & vbCrLf & "Học kỳ 1", New Font("Arial", 12), Color.Black)}, 3)
        answer.WaitForExit(30000)

        Using pack As New ExcelPackage(New IO.FileInfo(path))
            Dim ws = pack.Workbook.Worksheets("fgDiem")
            ' The title's CrLf is stored as a lone Lf.
            Assert.Equal("BẢNG ĐIỂM" & vbLf & "Học kỳ 1", ws.Cells("A1").Value)
            Assert.Equal({"A1:D1", "A3:A4", "B3:C3"}, ws.MergedCells.Cast(Of String).OrderBy(Function(a) a).ToArray())
            Assert.Equal({"STT", "Điểm", "TP1", "TP2", "Ngày thi"}, {ws.Cells("A3").Text, ws.Cells("B3").Text, ws.Cells("B4").Text, ws.Cells("C4").Text, ws.Cells("D3").Text})
            ' Row 5 holds grid row 2: 2000 shows as 2,000, the string 02 keeps its leading zero as
            ' text (C7 below carries the @ format), and 2 June 2024 is written day first.
            Assert.Equal({"1", "2,000", "02", "02/06/2024"}, {ws.Cells("A5").Text, ws.Cells("B5").Text, ws.Cells("C5").Text, ws.Cells("D5").Text})
            Assert.Equal("03/06/2024", ws.Cells("D6").Text)
            Assert.Equal("@", ws.Cells("C7").Style.Numberformat.Format)
            Assert.Equal(ExcelHorizontalAlignment.Center, ws.Column(4).Style.HorizontalAlignment)
            Assert.Equal(8.0, ws.Column(1).Width, 1)
            Assert.Equal(17.0, ws.Column(2).Width, 1)
            Assert.Equal({22.5, 22.5, 22.5}, {ws.Row(5).Height, ws.Row(6).Height, ws.Row(7).Height})
            Assert.NotEqual(22.5, ws.Row(4).Height)
            Assert.NotEqual(22.5, ws.Row(8).Height)
        End Using
    End Sub

    <Fact>
    Public Sub WorkbookReadsSheetNamesAndEmptySheets()
        Dim path = TempFile()
        Using pack As New ExcelPackage(New IO.FileInfo(path))
            pack.Workbook.Worksheets.Add("Lop")
            pack.Workbook.Worksheets.Add("Trong")
            pack.Save()
        End Using
        Dim export As New ExportToExcel
        Assert.Equal({"Lop", "Trong"}, export.GetSheetNameTable(path).Rows.Cast(Of DataRow).Select(Function(r) r("SheetName").ToString()).ToArray())
        Dim dt = export.GetDataTable(path, "Trong", 1)
        Assert.Equal({0, 0}, {dt.Columns.Count, dt.Rows.Count})
        Assert.Throws(Of IO.FileNotFoundException)(Function() export.GetSheetNameTable(path & ".none"))
    End Sub
End Class
