' Shows any object a caller puts in data as a grid on a gradient-painted window with a close
' button. Data must be assigned before the form loads, because it is bound only once, in the Load
' handler.
Imports GarviLin.Client
Imports System.Data.SqlClient

Public Class frmXemCacTruongDuLieu
    Public data As Object

    Private Sub frm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A binding failure is caught and ignored, so the form still opens with an empty grid.
        Try
            dgvDanhSach.DataSource = data
        Catch ex As Exception

        End Try
        
    End Sub

    Private Sub frmXemCacTruongDuLieu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim br As Brush
        ' At an angle of 90 degrees, the brush blends from gBgColor1 to gBgColor2 from top to
        ' bottom.
        br = New Drawing2D.LinearGradientBrush(New Drawing.Rectangle(0, 0, Me.Width, Me.Height), gBgColor1, gBgColor2, 90.0F)
        e.Graphics.FillRectangle(br, 0, 0, Me.Width, Me.Height)
        ' A new brush is made on every paint, so it is disposed here each time.
        br.Dispose()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Handling this event, even with an empty body, stops the grid from showing its default error
    ''' dialog for values it cannot display.
    ''' </summary>
    Private Sub dgvDanhSach_DataError(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgvDanhSach.DataError

    End Sub
End Class
