Namespace Global.GarviLin.Client
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTrangThai
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTrangThai = New System.Windows.Forms.Label
        Me.pbMaster = New System.Windows.Forms.ProgressBar
        Me.pbSlave = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'lblTrangThai
        '
        Me.lblTrangThai.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblTrangThai.Location = New System.Drawing.Point(12, 9)
        Me.lblTrangThai.Name = "lblTrangThai"
        Me.lblTrangThai.Size = New System.Drawing.Size(376, 23)
        '
        'pbMaster
        '
        Me.pbMaster.Location = New System.Drawing.Point(12, 35)
        Me.pbMaster.Name = "pbMaster"
        Me.pbMaster.Size = New System.Drawing.Size(376, 20)
        '
        'pbSlave
        '
        Me.pbSlave.Location = New System.Drawing.Point(12, 61)
        Me.pbSlave.Name = "pbSlave"
        Me.pbSlave.Size = New System.Drawing.Size(376, 20)
        '
        'frmTrangThai
        '
        Me.ClientSize = New System.Drawing.Size(400, 93)
        Me.Controls.Add(Me.lblTrangThai)
        Me.Controls.Add(Me.pbMaster)
        Me.Controls.Add(Me.pbSlave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmTrangThai"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Trạng thái"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTrangThai As System.Windows.Forms.Label
    Friend WithEvents pbMaster As System.Windows.Forms.ProgressBar
    Friend WithEvents pbSlave As System.Windows.Forms.ProgressBar
End Class
End Namespace
