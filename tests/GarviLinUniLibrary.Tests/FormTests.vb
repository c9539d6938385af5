''' <summary>
''' Shows frmXemCacTruongDuLieu over a three-row DataTable and checks that its read-only grid
''' mirrors the table's columns and rows, then that the toolstrip's cmdClose button disposes the
''' form.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub XemCacTruongDuLieuShowsTheTableAndClosesOnThoat()
        Dim dt As New DataTable
        dt.Columns.Add("Ma_sv")
        dt.Columns.Add("Ho_ten")
        dt.Rows.Add("SV01", "Nguyễn Văn A")
        dt.Rows.Add("SV02", "Trần Thị B")
        dt.Rows.Add("SV03", "Lê Văn C")
        Dim frm As New frmXemCacTruongDuLieu
        frm.data = dt
        frm.Show()
        Application.DoEvents()
        Dim grid = CType(frm.Controls("dgvDanhSach"), DataGridView)
        ' Exactly three rows means the grid adds no empty new-row line after the data.
        Assert.Equal(3, grid.Rows.Count)
        Assert.Equal({"Ma_sv", "Ho_ten"}, grid.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.Name).ToArray())
        Assert.Equal("Trần Thị B", grid.Rows(1).Cells(1).Value)
        Assert.True(grid.ReadOnly)
        Dim strip = CType(frm.Controls("ToolStrip"), ToolStrip)
        strip.Items("cmdClose").PerformClick()
        Application.DoEvents()
        Assert.True(frm.IsDisposed)
    End Sub
End Class
