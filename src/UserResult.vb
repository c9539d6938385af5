''' <summary>
''' Holds a user's subject, user name and authentication time as text.
''' </summary>
Public Class UserResult
    Public Property [sub] As String
    Public Property user_name As String
    Public Property auth_time As String
End Class
