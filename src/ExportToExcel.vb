' Writes the visible contents of a C1FlexGrid or a DataGridView into a new .xlsx workbook through
' EPPlus, and reads .xlsx workbooks back as a list of sheet names or as a table of strings. Each
' export first picks a target file, either from a save dialog or, for the DataGridView case, from
' a given path, and deletes any existing file at that path. It then adds one worksheet named after
' the grid, writes title blocks through Write_title or Write_title_special, then header cells,
' then body cells. Borders, fonts and fills are applied to the header and body blocks before
' SaveAs. Column widths scale grid pixel widths by wid_rate or wid_rate1. Reading opens the file
' through a read-only FileStream and converts the chosen sheet with WorksheetToDataTable.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Data.OleDb
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports C1.Win.C1FlexGrid
Imports GarviLin.Client
Imports GarviLin.Machine
Public Class ExportToExcel
    ''' <summary>
    ''' Multiplier on a base height of 15 for each data row in ExportFromC1flexgridToExcel. At its
    ''' default of 1, row heights are left untouched; 1.5 gives 22.5.
    ''' </summary>
    Public hei_rate As Single = 1
    ''' <summary>
    ''' Scale from DataGridView column pixel width to worksheet column width, so a 200-pixel column
    ''' becomes width 30.
    ''' </summary>
    Public Const wid_rate As Single = 0.15
    ''' <summary>
    ''' Scale applied to a C1FlexGrid column's WidthDisplay before CInt rounds it, so 100 pixels
    ''' gives width 17.
    ''' </summary>
    Public Const wid_rate1 As Single = 0.17
    ''' <summary>
    ''' When True, both exports report progress to the progress form for each written cell and close
    ''' that form after saving.
    ''' </summary>
    Private _hien_thi_tien_trinh As Boolean = True
    ''' <summary>
    ''' When False, Write_title_special replaces vbCrLf in text titles with a bare line feed,
    ''' Chr(10), before writing the cell. When True, the text is written unchanged.
    ''' </summary>
    Private _officeXP As Boolean = True
    Public Property Hien_thi_tien_trinh() As Boolean
        Get
            Return _hien_thi_tien_trinh
        End Get

        Set(ByVal Value As Boolean)
            _hien_thi_tien_trinh = Value
        End Set

    End Property
    Public Property OfficeXP() As Boolean
        Get
            Return _officeXP
        End Get

        Set(ByVal Value As Boolean)
            _officeXP = Value
        End Set

    End Property
    ''' <summary>
    ''' Counts the items of an enumerator by walking it to the end. Reset is called first, so a
    ''' partly consumed enumerator is still counted from its start; afterwards the enumerator is
    ''' left at its end.
    ''' </summary>
    Private Function Get_len(ByVal ie As System.Collections.IEnumerator) As Integer
        Dim index As Integer = 0
        ie.Reset()
        Do While ie.MoveNext()
            index += 1
        Loop
        Return index
    End Function

    ''' <summary>
    ''' Maps a 1-based column number to a letter by character-code offset: 1 gives A and 26 gives Z.
    ''' Only 1 to 26 yield letters.
    ''' </summary>
    Private Function Tim_chu(ByVal col As Integer) As Char
        Return Chr(col + 65 - 1)
    End Function
    ''' <summary>
    ''' Builds an A1-style address from a 1-based row and column. Above 26, the column splits into a
    ''' leading letter and a trailing letter, with the trailing part running 1 to 26 instead of 0 to
    ''' 25. For example, column 28 gives cls2 = 2 and so = 1, which yields AB. At most two letters
    ''' are produced.
    ''' </summary>
    Private Function Tinh_toado(ByVal row As Integer, ByVal col As Integer) As String
        Dim toa_do As String
        Dim so As Integer
        Dim cls2 As Integer
        If col <= 26 Then
            toa_do = Tim_chu(col) & row.ToString
        Else
            cls2 = col Mod 26
            ' A remainder of 0 means the trailing letter is Z, so it is set to 26 and the leading
            ' count falls by one. Column 52 therefore gives so = 1 and AZ, where the raw remainder
            ' would give B followed by the character before A.
            If cls2 = 0 Then cls2 = 26
            so = (col - cls2) / 26
            toa_do = Tim_chu(so) & Tim_chu(cls2) & row.ToString
        End If
        Return toa_do
    End Function
    ''' <summary>
    ''' Writes each Xls_title into a merged, centred range. The range starts at the cell of its
    ''' First address and ends at its Last address, with the end column moved right by col.
    ''' ExportFromDataGridViewToExcel passes the exported column count minus one, so titles widen
    ''' across the table. With the default col of 0, the range is exactly First to Last. The face is
    ''' Times New Roman, while size and bold come from the title's font. A Nothing list writes
    ''' nothing.
    ''' </summary>
    Private Sub Write_title(ByRef ws As ExcelWorksheet, ByVal titles As ArrayList, Optional ByVal col As Integer = 0)
        If Not titles Is Nothing Then
            Dim ex_adr2 As Object
            Dim ex_r As ExcelRange
            Dim ex_ad As ExcelAddress

            Dim i As Integer
            Dim x_title As Xls_title
            For i = 0 To titles.Count - 1
                x_title = CType(titles.Item(i), Xls_title)
                ex_ad = New ExcelAddress(x_title.First)
                ex_adr2 = New ExcelAddress(x_title.Last)
                ex_r = ws.Cells(ex_ad.Start.Row, ex_ad.Start.Column, ex_adr2.Start.Row, ex_adr2.Start.Column + col)
                ex_r.Style.Font.Name = "Times New Roman"
                ex_r.Style.Font.Size = x_title.font.Size
                If x_title.font.Bold Then ex_r.Style.Font.Bold = True
                ex_r.Style.WrapText = False
                ex_r.Merge = True
                ex_r.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
                ' A Bitmap is added as a picture anchored at the top-left of First and is not put
                ' in the cell. SetPosition takes 0-based row and column, hence the minus one. Any
                ' other value becomes the merged range's value. Each picture is named Title plus
                ' its list index.
                If x_title.Value.GetType().FullName <> "System.Drawing.Bitmap" Then
                    ex_r.Value = x_title.Value
                Else
                    ws.Drawings.AddPicture("Title" & i, CType(x_title.Value, System.Drawing.Bitmap)).SetPosition(ex_ad.Start.Row - 1, 0, ex_ad.Start.Column - 1, 0)
                End If
            Next
        Else
        End If
    End Sub
    ''' <summary>
    ''' Lays out titles like Write_title but never widens them: each title merges exactly First to
    ''' Last and is always bold. Text values are cast to String and may have their line breaks
    ''' converted depending on OfficeXP. WrapText is not touched here.
    ''' </summary>
    Private Sub Write_title_special(ByRef ws As ExcelWorksheet, ByVal titles As ArrayList, ByVal Tieu_de_chuc_danh1 As String, ByVal Tieu_de_chuc_danh2 As String)
        If Not titles Is Nothing Then
            Dim ex_adr2 As Object
            Dim ex_r As ExcelRange
            Dim ex_ad As ExcelAddress

            Dim i As Integer
            Dim x_title As Xls_title
            Dim str_ As String
            For i = 0 To titles.Count - 1
                x_title = CType(titles.Item(i), Xls_title)
                ex_ad = New ExcelAddress(x_title.First)
                ex_adr2 = New ExcelAddress(x_title.Last)
                ex_r = ws.Cells(ex_ad.Start.Row, ex_ad.Start.Column, ex_adr2.Start.Row, ex_adr2.Start.Column)
                ex_r.Style.Font.Name = "Times New Roman"
                ex_r.Style.Font.Size = x_title.font.Size
                ex_r.Style.Font.Bold = True
                ex_r.Merge = True
                ex_r.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
                If x_title.Value.GetType().FullName <> "System.Drawing.Bitmap" Then
                    str_ = CType(x_title.Value, String)
                    If Not OfficeXP Then
                        str_ = str_.Replace(vbCrLf, Chr(10))
                    End If
                    ex_r.Value = str_
                Else
                    ws.Drawings.AddPicture("Title" & i, CType(x_title.Value, System.Drawing.Bitmap)).SetPosition(ex_ad.Start.Row - 1, 0, ex_ad.Start.Column - 1, 0)
                End If
            Next
        Else
        End If
    End Sub
    ''' <summary>
    ''' Exports the flex grid to a workbook the user picks. Fixed rows form the header and the
    ''' remaining rows form the body. Grid row r lands on sheet row r + start_row, and each visible
    ''' column takes the next sheet column from start_col, so hidden columns close up. Titles use
    ''' their own absolute First and Last addresses, independent of start_row, so start_row decides
    ''' whether the grid sits below them.
    ''' </summary>
    Public Sub ExportFromC1flexgridToExcel(ByVal fg As C1.Win.C1FlexGrid.C1FlexGrid, Optional ByVal titles As ArrayList = Nothing, _
    Optional ByVal start_row As Integer = 1, Optional ByVal start_col As Integer = 1, Optional ByVal with_color As Boolean = False, _
    Optional ByVal font_name As String = "Times New Roman", _
    Optional ByVal font_size As Integer = 12, _
    Optional ByVal Tieu_de_chuc_danh1 As String = "", Optional ByVal Tieu_de_chuc_danh2 As String = "")
        Dim FileName As String = ""
        Dim SaveFileDialog1 As New SaveFileDialog
        With SaveFileDialog1
            .Filter = "Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
            .FilterIndex = 1
            .RestoreDirectory = True
        End With
        ' Cancelling the dialog ends the export before any file is touched.
        If SaveFileDialog1.ShowDialog = DialogResult.OK Then
            FileName = SaveFileDialog1.FileName
        Else
            Exit Sub
        End If
        Dim MyFileInfo As New FileInfo(FileName)
        ' An existing file is deleted first, so the package starts from an empty workbook rather
        ' than loading the old one.
        If MyFileInfo.Exists Then
            MyFileInfo.Delete()
            MyFileInfo = New FileInfo(FileName)
        End If
        Try
            Using excelPack As New ExcelPackage(MyFileInfo)

                Dim index As Integer
                Dim r As Integer
                Dim c As Integer
                Dim k As Integer
                Dim len1 As Integer
                Dim col As Integer

                Dim rg_tempt As C1.Win.C1FlexGrid.CellRange
                Dim ws As ExcelWorksheet = excelPack.Workbook.Worksheets.Add(fg.Name)

                ' The progress maximums are the full row and column counts, hidden columns and
                ' fixed rows included, while Show is called only for body cells of visible
                ' columns.
                Dim fr_tien_trinh_master As frmTrangThai = New frmTrangThai
                fr_tien_trinh_master.Master_Max = fg.Rows.Count
                fr_tien_trinh_master.Slave_Max = fg.Cols.Count
                Write_title_special(ws, titles, Tieu_de_chuc_danh1, Tieu_de_chuc_danh2)
                Dim ex_r As ExcelRange
                Dim R_start As ExcelRange
                index = 0
                ' First pass sets each visible column's width and centre alignment and writes the
                ' fixed rows. index counts the visible columns written so far and is the sheet
                ' column offset from start_col.
                For col = 0 To fg.Cols.Count - 1
                    If fg.Cols.Item(col).Visible Then
                        ws.Column(index + start_col).Width = CInt(fg.Cols.Item(col).WidthDisplay * wid_rate1)
                        If fg.Cols.Item(col).TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter Then
                            ws.Column(index + start_col).Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
                        End If
                        ' Each header cell fills the sheet range covering the vertical extent of
                        ' its merged range in the grid. For example, a header spanning grid rows 0
                        ' to 1 with start_row 1 writes into sheet rows 1 to 2 of that column and
                        ' merges them. Merge errors are swallowed, so the value is still written.
                        For r = 0 To fg.Rows.Fixed - 1
                            rg_tempt = fg.GetMergedRange(r, col)
                            ex_r = ws.Cells(rg_tempt.TopRow + start_row, index + start_col, rg_tempt.BottomRow + start_row, index + start_col)
                            ex_r.Value = fg.Item(r, col)
                            ex_r.Style.WrapText = True
                            Try
                                If rg_tempt.BottomRow - rg_tempt.TopRow > 0 Then ex_r.Merge = True
                            Catch ex As Exception
                                'Merge false
                            End Try
                        Next

                        index += 1
                    End If
                Next
                ' Second pass merges header cells horizontally. c is the sheet column offset and
                ' only advances on visible columns. When a grid cell's merged range spans len1
                ' extra grid columns, that many extra sheet columns are merged, and both c and k
                ' jump past them. Example: a range over grid columns 2 to 4 (len1 = 2) at c = 1
                ' merges sheet columns start_col + 1 to start_col + 3, then c becomes 4 and k
                ' becomes 5. If the merge throws, neither c nor k jumps.
                For r = 0 To fg.Rows.Fixed - 1
                    c = 0
                    For k = 0 To fg.Cols.Count - 1
                        If fg.Cols.Item(k).Visible Then
                            rg_tempt = fg.GetMergedRange(r, k)
                            ' len1 counts every grid column inside the merged range, hidden ones
                            ' included.
                            len1 = rg_tempt.RightCol - rg_tempt.LeftCol
                            If len1 > 0 Then

                                R_start = ws.Cells(r + start_row, c + start_col, r + start_row, c + start_col + len1)
                                Try
                                    R_start.Merge = True
                                    c = c + len1
                                    k = k + len1
                                Catch ex As Exception
                                End Try
                            End If
                            c += 1
                        End If
                    Next
                Next
                ' Third pass writes body cells column by column. A Nothing value becomes an empty
                ' string. Other values keep their type, and a format is chosen by runtime type:
                ' Int32 and Int64 get thousands separators, DateTime gets day/month/year and
                ' String gets the text format @. Other types, such as Decimal or Double, keep the
                ' default format.
                index = 0
                c = 0
                For col = 0 To fg.Cols.Count - 1
                    If fg.Cols.Item(col).Visible Then
                        For r = fg.Rows.Fixed To fg.Rows.Count - 1
                            ex_r = ws.Cells(r + start_row, index + start_col, r + start_row, index + start_col)
                            If fg.Item(r, col) Is Nothing Then
                                ex_r.Value = ""
                            Else

                                Dim cellValue As Object = fg.Item(r, col)
                                ex_r.Value = cellValue
                                ex_r.Style.WrapText = True
                                Select Case cellValue.GetType.FullName
                                    Case "System.Int64", "System.Int32"
                                        ex_r.Style.Numberformat.Format = "#,##0"
                                    Case "System.DateTime"
                                        ex_r.Style.Numberformat.Format = "dd/MM/yyyy"
                                    Case "System.String"
                                        ex_r.Style.Numberformat.Format = "@"
                                End Select

                            End If

                            ' Progress is given grid row and column indices, not sheet
                            ' coordinates.
                            If Hien_thi_tien_trinh Then fr_tien_trinh_master.Show(r, col, "Tiến trình thực hiện")
                        Next
                        index += 1
                    End If
                Next
                ' Repeats the horizontal merge pass over every grid row, so merged body cells are
                ' merged too. Header rows are visited again, and their merges go through the same
                ' Try.
                For r = 0 To fg.Rows.Count - 1
                    c = 0
                    For k = 0 To fg.Cols.Count - 1
                        If fg.Cols.Item(k).Visible Then
                            rg_tempt = fg.GetMergedRange(r, k)
                            len1 = rg_tempt.RightCol - rg_tempt.LeftCol
                            If len1 > 0 Then
                                R_start = ws.Cells(r + start_row, c + start_col, r + start_row, c + start_col + len1)
                                Try
                                    R_start.Merge = True
                                    c = c + len1
                                    k = k + len1
                                Catch ex As Exception
                                End Try
                            End If
                            c += 1
                        End If
                    Next
                Next
                ' Both counters step back so that start_row + 1 is the first sheet row used and
                ' index + start_col is the last sheet column used. Example: start_row 1, three
                ' visible columns and two fixed rows give a header block of A1:C2.
                start_row -= 1
                index = index - 1
                ' The header block gets thin borders, bold text, wrapping, a light grey fill and
                ' centring both ways.
                ex_r = ws.Cells(start_row + 1, start_col, start_row + fg.Rows.Fixed, index + start_col)
                ex_r.Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Top.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Left.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Right.Style = ExcelBorderStyle.Thin
                ex_r.Style.Font.Name = font_name
                ex_r.Style.Font.Size = font_size
                ex_r.Style.Font.Bold = True
                ex_r.Style.WrapText = True
                ex_r.Style.Fill.PatternType = ExcelFillStyle.Solid
                ex_r.Style.Fill.BackgroundColor.SetColor(Color.LightGray)
                ex_r.Style.VerticalAlignment = ExcelVerticalAlignment.Center
                ex_r.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
                ex_r = Nothing
                ' The body block runs from the row below the header to fg.Rows.Count + start_row,
                ' the sheet row of the last grid row. It has a white fill and is not bold.
                ex_r = ws.Cells(start_row + fg.Rows.Fixed + 1, start_col, fg.Rows.Count + start_row, index + start_col)
                ex_r.Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Top.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Left.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Right.Style = ExcelBorderStyle.Thin
                ex_r.Style.Font.Name = font_name
                ex_r.Style.Font.Size = font_size
                ex_r.Style.Fill.PatternType = ExcelFillStyle.Solid
                ex_r.Style.Fill.BackgroundColor.SetColor(Color.White)
                ex_r.Style.VerticalAlignment = ExcelVerticalAlignment.Center
                ex_r = Nothing
                ' Only body rows are resized; header rows are left alone.
                If hei_rate <> 1 Then
                    For i As Integer = start_row + fg.Rows.Fixed + 1 To fg.Rows.Count + start_row
                        ws.Row(i).Height = 15 * hei_rate
                    Next
                End If
                excelPack.SaveAs(MyFileInfo)
                If Hien_thi_tien_trinh Then fr_tien_trinh_master.Close()
                ' Answering Yes passes the path to Process.Start, which opens the file with the
                ' program associated with its extension.
                If MsgBox("Đã xuất dữ liệu ra file Excel thành công, bạn có mở file không?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start(FileName)
                End If
            End Using
        Catch ex As Exception
            Throw ex

        End Try
    End Sub
    ''' <summary>
    ''' Exports the DataGridView's visible columns, leaving out image columns and a column named
    ''' Chon. It writes one header row of HeaderText at start_row and one sheet row per grid row
    ''' after it. A non-empty FileName1 skips both the save dialog and the closing prompt to open
    ''' the file.
    ''' </summary>
    Public Sub ExportFromDataGridViewToExcel(ByVal grdVieew As DataGridView, Optional ByVal titles As ArrayList = Nothing, _
    Optional ByVal start_row As Integer = 1, Optional ByVal start_col As Integer = 1, _
    Optional ByVal font_name As String = "Times New Roman", _
    Optional ByVal font_size As Integer = 12, _
    Optional ByVal FileName1 As String = "", Optional ByVal ExportField As Boolean = False)
        Try
            Dim FileName As String = FileName1
            If FileName = "" Then
                Dim SaveFileDialog1 As New SaveFileDialog
                With SaveFileDialog1
                    .Filter = "Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
                    .FilterIndex = 1
                    .RestoreDirectory = True
                End With

                If SaveFileDialog1.ShowDialog = DialogResult.OK Then
                    FileName = SaveFileDialog1.FileName
                Else
                    Exit Sub
                End If
            End If
            Dim MyFileInfo As New FileInfo(FileName)
            If MyFileInfo.Exists Then
                MyFileInfo.Delete()
                MyFileInfo = New FileInfo(FileName)
            End If
            Using excelPack As New ExcelPackage(MyFileInfo)

                Dim index As Integer
                Dim r As Integer
                Dim col As Integer
                Dim ws As ExcelWorksheet = excelPack.Workbook.Worksheets.Add(grdVieew.Name)
                Dim fr_tien_trinh_master As frmTrangThai = New frmTrangThai
                fr_tien_trinh_master.Master_Max = grdVieew.Rows.Count
                fr_tien_trinh_master.Slave_Max = grdVieew.Columns.Count
                ' With ExportField, the header and body move down one row, and each exported
                ' column's Name goes to sheet row 1, regardless of start_row.
                If ExportField = True Then
                    start_row = start_row + 1
                End If

                Dim ex_r As ExcelRange
                index = 0
                For col = 0 To grdVieew.Columns.Count - 1
                    ' This column filter is repeated in the data loop below. Both loops must
                    ' agree, because index alone maps grid columns to sheet columns, and any
                    ' difference would shift values away from their headers.
                    If grdVieew.Columns(col).GetType().ToString <> "System.Windows.Forms.DataGridViewImageColumn" And grdVieew.Columns(col).Name.ToString <> "Chon" Then
                        If grdVieew.Columns(col).Visible = True Then
                            ws.Column(index + start_col).Width = grdVieew.Columns(col).Width * wid_rate
                            ex_r = ws.Cells(start_row, index + start_col)
                            ex_r.Value = grdVieew.Columns(col).HeaderText
                            If ExportField = True Then
                                ws.Cells(1, index + start_col).Value = grdVieew.Columns(col).Name
                            End If
                            index += 1
                        End If
                    End If
                Next
                ' Titles are written after the header loop because their width needs the exported
                ' column count: index - 1 extra columns stretch each title across the table.
                Write_title(ws, titles, index - 1)
                index = 0
                ' From here on, start_row is the sheet row of grid row 0.
                start_row += 1
                'Export records.

                For col = 0 To grdVieew.Columns.Count - 1
                    If grdVieew.Columns(col).GetType().ToString <> "System.Windows.Forms.DataGridViewImageColumn" And grdVieew.Columns(col).Name.ToString <> "Chon" Then

                        If grdVieew.Columns(col).Visible = True Then

                            ' Grid row r goes to sheet row r + start_row. A cell whose Value is
                            ' Nothing is not written, so the sheet cell stays empty but still
                            ' falls inside the bordered body range.
                            For r = 0 To grdVieew.Rows.Count - 1
                                If Not grdVieew.Rows.Item(r).Cells.Item(col).Value Is Nothing Then
                                    ex_r = ws.Cells(r + start_row, index + start_col)
                                    ' EditedFormattedValue is the value as displayed: text for
                                    ' text box columns and a Boolean for check box columns. The
                                    ' format choice below follows the column's ValueType, not the
                                    ' type of the written value.
                                    ex_r.Value = grdVieew.Rows.Item(r).Cells.Item(col).EditedFormattedValue

                                    ' A Boolean, or the text True or False in any letter case,
                                    ' becomes X for true and an empty string for false.
                                    If ex_r.Value.ToString.ToUpper = "FALSE" Then
                                        ex_r.Value = ""
                                    End If
                                    If ex_r.Value.ToString.ToUpper = "TRUE" Then
                                        ex_r.Value = "X"
                                    End If


                                    If Not grdVieew.Columns(col).ValueType Is Nothing Then
                                        Select Case grdVieew.Columns(col).ValueType.Name
                                            Case "DateTime"
                                                ex_r.Style.Numberformat.Format = "dd/MM/yyyy"
                                            ' For numeric columns, the choice looks for a dot in
                                            ' the written text. For example, 1234.5 gets two
                                            ' decimals and 1234 gets none. A value displayed with
                                            ' a comma as the decimal separator gets the
                                            ' whole-number format.
                                            Case "Int", "Int32", "Decimal", "Double", "Single"
                                                If ex_r.Value.ToString.Contains(".") Then
                                                    ex_r.Style.Numberformat.Format = "#,##0.00"
                                                Else
                                                    ex_r.Style.Numberformat.Format = "#,##0"
                                                End If
                                            Case "String"
                                                ex_r.Style.Numberformat.Format = "@"
                                        End Select
                                    End If

                                    ' Alignment names such as MiddleCenter, TopLeft or BottomRight
                                    ' are matched by substring, so every vertical variant maps to
                                    ' the same horizontal alignment. NotSet matches none of them
                                    ' and keeps the default.
                                    If InStr(grdVieew.Columns(col).DefaultCellStyle.Alignment.ToString, "Center") Then
                                        ex_r.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
                                    ElseIf InStr(grdVieew.Columns(col).DefaultCellStyle.Alignment.ToString, "Left") Then
                                        ex_r.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left
                                    ElseIf InStr(grdVieew.Columns(col).DefaultCellStyle.Alignment.ToString, "Right") Then
                                        ex_r.Style.HorizontalAlignment = ExcelHorizontalAlignment.Right
                                    End If

                                End If
                                If Hien_thi_tien_trinh Then fr_tien_trinh_master.Show(r, col, "Tiến trình thực hiện")
                            Next
                            index += 1
                        End If
                    End If
                Next
                ' Both counters step back as in the flex grid export: start_row becomes the header
                ' row and index + start_col the last exported column. Example: start_row 1, no
                ' ExportField and four exported columns give a header of A1:D1 and a body from row
                ' 2 to Rows.Count + 1.
                start_row -= 1
                index = index - 1

                ex_r = ws.Cells(start_row, start_col, start_row, index + start_col)
                ex_r.Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Top.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Left.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Right.Style = ExcelBorderStyle.Thin
                ex_r.Style.Font.Name = font_name
                ex_r.Style.Font.Size = font_size
                ex_r.Style.Font.Bold = True
                ex_r.Style.WrapText = True
                ex_r.Style.Fill.PatternType = ExcelFillStyle.Solid
                ex_r.Style.Fill.BackgroundColor.SetColor(Color.LightGray)
                ex_r.Style.VerticalAlignment = ExcelVerticalAlignment.Center
                ex_r.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
                ex_r = Nothing
                ' Unlike the flex grid export, the body block here also wraps text.
                ex_r = ws.Cells(start_row + 1, start_col, grdVieew.Rows.Count + start_row, index + start_col)
                ex_r.Style.Border.Bottom.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Top.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Left.Style = ExcelBorderStyle.Thin
                ex_r.Style.Border.Right.Style = ExcelBorderStyle.Thin
                ex_r.Style.Font.Name = font_name
                ex_r.Style.Font.Size = font_size
                ex_r.Style.WrapText = True
                ex_r.Style.Fill.PatternType = ExcelFillStyle.Solid
                ex_r.Style.Fill.BackgroundColor.SetColor(Color.White)
                ex_r.Style.VerticalAlignment = ExcelVerticalAlignment.Center
                ex_r = Nothing
                excelPack.SaveAs(MyFileInfo)
                If Hien_thi_tien_trinh Then fr_tien_trinh_master.Close()
                ' The prompt to open the file appears only when the file was chosen through the
                ' dialog.
                If FileName1 = "" Then
                    If MsgBox("Đã xuất dữ liệu ra file Excel thành công, bạn có mở file không?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        System.Diagnostics.Process.Start(FileName)
                    End If
                End If
            End Using
        Catch ex As Exception
            Throw ex

        End Try
    End Sub
    ''' <summary>
    ''' Lists every worksheet of the workbook at path, in workbook order, as rows of a two-column
    ''' table in which SheetName and SheetName1 hold the same name. The file is opened for reading
    ''' with FileShare.Read, so other readers are allowed, but a process that holds write access
    ''' blocks the open. AcceptChanges leaves the returned rows with no pending changes.
    ''' </summary>
    Public Function GetSheetNameTable(ByVal path As String) As DataTable
        Dim datatable As New DataTable
        Try
            datatable.Columns.Add("SheetName")
            datatable.Columns.Add("SheetName1")
            Using ExcelPackage As New ExcelPackage()
                Using stream As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    ExcelPackage.Load(stream)
                End Using
                Dim ws As Object
                Try
                    ws = ExcelPackage.Workbook.Worksheets(1)
                Catch ex As Exception
                    ws = ExcelPackage.Workbook.Worksheets(1)
                End Try

                For Each eWs In ExcelPackage.Workbook.Worksheets
                    Dim drTemp As DataRow
                    drTemp = datatable.NewRow()

                    drTemp.Item("SheetName") = eWs.Name
                    drTemp.Item("SheetName1") = eWs.Name
                    datatable.Rows.Add(drTemp)
                Next
                ExcelPackage.Dispose()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        datatable.AcceptChanges()
        Return datatable
    End Function
    ''' <summary>
    ''' Reads sheet SheetName of the workbook at path into a table of strings. Row rowStart is the
    ''' header row, since hasHeader is always True from here, and every later row up to the sheet's
    ''' last used row is data.
    ''' </summary>
    Public Function GetDataTable(ByVal path As String, ByVal SheetName As String, ByVal rowStart As Integer) As DataTable
        Dim dt As New DataTable
        Try
            Using ExcelPackage As New ExcelPackage()
                Using stream As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    ExcelPackage.Load(stream)
                End Using
                Dim ws As Object
                Try
                    ws = ExcelPackage.Workbook.Worksheets(SheetName)
                Catch ex As Exception
                    ws = ExcelPackage.Workbook.Worksheets(SheetName)
                End Try

                dt = WorksheetToDataTable(ws, True, rowStart)
                ExcelPackage.Dispose()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Converts a worksheet to a DataTable whose columns are all String, filled from each cell's
    ''' Text, which is the displayed and formatted text rather than the raw value. Columns start at
    ''' sheet column 1 and end at the last used column, ws.Dimension.End.Column. A sheet with no
    ''' Dimension gives an empty table named after the sheet.
    ''' </summary>
    Private Function WorksheetToDataTable(ByVal ws As OfficeOpenXml.ExcelWorksheet, ByVal hasHeader As Boolean, ByVal rowStart As Integer) As DataTable
        Dim dt As New DataTable(ws.Name)
        Try
            If Not ws.Dimension Is Nothing Then
                Dim totalCols As Integer = ws.Dimension.End.Column
                Dim totalRows As Integer = ws.Dimension.End.Row

                ' With a header, data starts one row below rowStart. For example, rowStart 3 takes
                ' names from row 3 and data from row 4 to the last used row.
                Dim startRow As Integer = If(hasHeader, rowStart + 1, rowStart)
                Dim ExcelRange As ExcelRange
                Dim ws_row As DataRow
                Dim COLUMNA_NAME As String
                For Each firstRowCell As ExcelRangeBase In ws.Cells(rowStart, 1, rowStart, totalCols)
                    ' With a header, row rowStart supplies the names. A blank name gets the DataTable
                    ' default ("Column1" and so on), and a repeated name makes Columns.Add throw.
                    ' Without a header, columns are named by position, for example "Column 3".
                    COLUMNA_NAME = If(hasHeader, firstRowCell.Text, String.Format("Column {0}", firstRowCell.Start.Column))
                    dt.Columns.Add(COLUMNA_NAME, GetType(String))
                Next
                ' Every row in the range becomes a DataRow, blank rows included. Columns left
                ' unfilled hold DBNull.
                For rowNum As Integer = startRow To totalRows
                    ExcelRange = ws.Cells(rowNum, 1, rowNum, totalCols)
                    ws_row = dt.NewRow
                    For Each cell As ExcelRangeBase In ExcelRange
                        ' Values are placed by sheet column position. A cell whose column has no
                        ' matching DataTable column is dropped, so data beyond the header's width
                        ' is cut off.
                        If dt.Columns.Count >= cell.Start.Column Then
                            ws_row.Item(cell.Start.Column - 1) = cell.Text
                        End If
                    Next
                    dt.Rows.Add(ws_row)
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return dt
    End Function
End Class
