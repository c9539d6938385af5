''' <summary>
''' Carries the result, message and token strings of an LDAP login.
''' </summary>
Public Class UserLoginLDAPResult
    Public Property Result As String
    Public Property Message As String
    Public Property Token As String
    Public Property access_token As String
End Class
