' Holds one message's data as a plain property bag. Each property reads and writes only its own
' private field, with no checks or conversion, so whatever a caller assigns is stored as given.
' Strings start empty and integers at zero, so a fresh instance returns no Nothing strings unless
' a caller assigns Nothing. SendDate has no initializer and stays at DateTime's default value
' until set.
Namespace Entity
Public Class Message

#Region "Member Variables"
    Private mCode As String = ""
    ''' <summary>
    ''' ID_sv and ID are two separate integers that the class never compares or links, and zero here
    ''' is only the starting value, with no other meaning given in this code.
    ''' </summary>
    Private mID_sv As Integer = 0 '' Người gửi
    Private mID As Integer = 0    '' Người nhận
    Private mTitle As String = ""
    Private mContent As String = ""
    Private mFromUser As String = ""   '' Người gửi
    Private mUserName As String = ""    '' Tên đăng nhập
    Private mToUser As String = ""   '' Tên Người nhận
    ''' <summary>
    ''' Without an initializer this holds DateTime.MinValue until a caller assigns it.
    ''' </summary>
    Private mSendDate As DateTime
    ''' <summary>
    ''' Starts False, and nothing in this class changes it, so only callers mark a message as
    ''' viewed.
    ''' </summary>
    Private mViewed As Boolean = False

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Kept exactly as assigned, with no trimming and no uniqueness check.
    ''' </summary>
    Public Property Code() As String
        Get
            Return mCode
        End Get
        Set(ByVal Value As String)
            mCode = Value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Public Property ID_sv() As Integer
        Get
            Return mID_sv
        End Get
        Set(ByVal Value As Integer)
            mID_sv = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return mTitle
        End Get
        Set(ByVal Value As String)
            mTitle = Value
        End Set
    End Property

    Public Property Content() As String
        Get
            Return mContent
        End Get
        Set(ByVal Value As String)
            mContent = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal Value As String)
            mUserName = Value
        End Set
    End Property

    Public Property FromUser() As String
        Get
            Return mFromUser
        End Get
        Set(ByVal Value As String)
            mFromUser = Value
        End Set
    End Property

    Public Property ToUser() As String
        Get
            Return mToUser
        End Get
        Set(ByVal Value As String)
            mToUser = Value
        End Set
    End Property

    Public Property SendDate() As DateTime
        Get
            Return mSendDate
        End Get
        Set(ByVal Value As DateTime)
            mSendDate = Value
        End Set
    End Property

    Public Property Viewed() As Boolean
        Get
            Return mViewed
        End Get
        Set(ByVal Value As Boolean)
            mViewed = Value
        End Set
    End Property

#End Region

#Region "Methods"

#End Region

End Class
End Namespace
