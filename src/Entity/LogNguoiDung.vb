Namespace Entity
''' <summary>
''' A user's log record posted to the portal; the portal checks code_security.
''' </summary>
Public Class LogNguoiDung

#Region "Member Variables"
    Private mcode_security As String = ""

#End Region

#Region "Public Properties"
    Public Property code_security() As String
        Get
            Return mcode_security
        End Get
        Set(ByVal Value As String)
            mcode_security = Value
        End Set
    End Property

#End Region

End Class
End Namespace
