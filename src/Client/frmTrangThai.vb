Namespace Global.GarviLin.Client
''' <summary>
''' Progress window of the exports: the master bar follows the row, the slave bar the column.
''' </summary>
Public Class frmTrangThai
    Public Property Master_Max() As Integer
        Get
            Return pbMaster.Maximum
        End Get
        Set(ByVal Value As Integer)
            pbMaster.Maximum = Value
        End Set
    End Property

    Public Property Slave_Max() As Integer
        Get
            Return pbSlave.Maximum
        End Get
        Set(ByVal Value As Integer)
            pbSlave.Maximum = Value
        End Set
    End Property

    ''' <summary>
    ''' Shows the window if it is hidden, moves both bars and sets the caption.
    ''' </summary>
    Public Overloads Sub Show(ByVal master As Integer, ByVal slave As Integer, ByVal caption As String)
        If Not Visible Then MyBase.Show()
        pbMaster.Value = master
        pbSlave.Value = slave
        lblTrangThai.Text = caption
        lblTrangThai.Update()
        Refresh()
    End Sub
End Class

''' <summary>
''' Background colours of the suite's forms, from the top of the gradient to the bottom.
''' </summary>
Public Module modGlobal
    Public gBgColor1 As Color = Color.White
    Public gBgColor2 As Color = Color.LightSteelBlue
End Module
End Namespace
