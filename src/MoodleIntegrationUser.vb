' Wraps Moodle REST web service calls for users, roles and cohorts. Each public method builds a
' server.php URL with the function name, the token and indexed parameters such as users[0][...],
' sends a POST through its own new WebClient, decodes the UTF-8 reply and maps it to a User,
' DataTable, string, Boolean or integer. getToken produces the token string that every other
' method takes, so it has to run first. No state is shared between calls. Failures are caught
' inside each method and become a default return value instead of propagating.
Imports Newtonsoft.Json
Imports System.Net

Public Class MoodleIntegrationUser
    ''' <summary>
    ''' Percent-encodes one value with Uri.EscapeDataString so that characters such as &amp;, = or a
    ''' space cannot split or end a parameter. For example, "a b&amp;c" becomes "a%20b%26c". Nothing
    ''' maps to an empty string, so String.Format always gets a value.
    ''' </summary>
    Friend Shared Function EncodeQueryValue(value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return System.Uri.EscapeDataString(value)
    End Function
    ''' <summary>
    ''' Creates one user from u as users[0]. The URL fixes createpassword=0, so the server does not
    ''' generate a password, and auth=manual. The username is lowercased before encoding. The URL is
    ''' built before the Try, so a Nothing u or u.username throws to the caller instead of returning
    ''' a User with a message.
    ''' </summary>
    Public Function core_user_create_users(urlHost As String, Token As String, u As User) As User
        Dim UrlUser As String
        Dim client As New WebClient()
        Dim result As User = New User()
        UrlUser = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_user_create_users&wstoken={0}&moodlewsrestformat=json&users[0][createpassword]=0&users[0][username]={1}&users[0][password]={2}&users[0][firstname]={3}&users[0][lastname]={4}&users[0][email]={5}&users[0][department]={6}&users[0][idnumber]={7}&users[0][auth]=manual", EncodeQueryValue(Token), EncodeQueryValue(u.username.ToLower), EncodeQueryValue(u.password), EncodeQueryValue(u.firstname), EncodeQueryValue(u.lastname), EncodeQueryValue(u.email), EncodeQueryValue(u.department), EncodeQueryValue(u.idnumber))
        Try

            client.Headers("content-type") = "application/json"

            ' The body is the JSON serialization of an empty string, which is just two quote
            ' characters. Every parameter is already in the URL, so the body carries none.
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
            Dim DataResult As Byte()
            DataResult = client.UploadData(UrlUser, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            ' This is only a substring test. A reply containing both brackets anywhere is parsed
            ' as an array. For example, [{"id":5,"username":"jdoe"}] yields a User with id 5. Any
            ' other reply is parsed as one object, which maps an error reply's message field onto
            ' User.message.
            If StrResult.Contains("[") And StrResult.Contains("]") Then
                Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(StrResult)
                ' An empty array leaves the blank User, with id 0 and an empty message.
                If users.Count > 0 Then
                    result = users(0)
                End If
            Else
                Dim singleUser As User = JsonConvert.DeserializeObject(Of User)(StrResult)
                result = singleUser
            End If
            Return result
        Catch ex As Exception
            ' Network and parse failures end up on the same blank User, so callers check message
            ' and id rather than catching exceptions.
            result.message = ex.Message
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Looks up users whose idnumber equals the given value and returns the reply as a DataTable.
    ''' Json.NET's DataTable conversion gives one row per returned object. The method returns
    ''' Nothing when the request, the deserialization or the column add throws.
    ''' </summary>
    Public Function core_user_get_users_by_field(urlHost As String, Token As String, idnumber As String) As DataTable
        Dim UrlUser As String
        Dim client As New WebClient()
        UrlUser = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_user_get_users_by_field&wstoken={0}&moodlewsrestformat=json&field=idnumber&values[0]={1}", EncodeQueryValue(Token), EncodeQueryValue(idnumber))
        Try
            client.Headers("content-type") = "application/json"
            Dim DataResult As Byte()
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
            DataResult = client.UploadData(UrlUser, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            ' These settings relax deserialization so that null and default values and unknown
            ' members do not cause errors.
            Dim settings As New JsonSerializerSettings()
            settings.NullValueHandling = NullValueHandling.Ignore
            settings.MissingMemberHandling = MissingMemberHandling.Ignore
            settings.DefaultValueHandling = DefaultValueHandling.Ignore
            Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(StrResult, settings)
            ' The Boolean "Chon" column is added after loading, so its values start as DBNull for
            ' every row. If the reply already had a Chon field, Add throws a duplicate-name error
            ' and the method returns Nothing.
            dt.Columns.Add("Chon", GetType(Boolean))
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Deletes one user by numeric id and returns the raw reply text. On failure it returns the
    ''' exception message instead, and since both are strings, the caller has to inspect the content
    ''' to tell them apart. The integer id needs no encoding.
    ''' </summary>
    Public Function core_user_delete_users(urlHost As String, Token As String, userid As Integer) As String
        Dim UrlUser As String
        Dim client As New WebClient()
        UrlUser = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_user_delete_users&moodlewsrestformat=json&wstoken={0}&userids[0]={1}", EncodeQueryValue(Token), userid)
        Try
            client.Headers("content-type") = "application/json"
            Dim DataResult As Byte()
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
            DataResult = client.UploadData(UrlUser, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            Return StrResult
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Assigns one role to one user. The two integers go into the URL unencoded, since digits need
    ''' none.
    ''' </summary>
    Public Function core_role_assign_roles(urlHost As String, Token As String, userid As Integer, roleid As Integer) As User
        Dim UrlUser As String
        Dim client As New WebClient()
        Dim result As User = New User()
        ' The role is always assigned at system level (instance id 0), so only the role and user
        ' vary between calls.
        UrlUser = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_role_assign_roles&moodlewsrestformat=json&wstoken={0}&assignments[0][roleid]={1}&assignments[0][userid]={2}&assignments[0][contextlevel]=system&assignments[0][instanceid]=0", EncodeQueryValue(Token), roleid, userid)
        Try
            client.Headers("content-type") = "application/json"
            Dim DataResult As Byte()
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
            DataResult = client.UploadData(UrlUser, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            If StrResult.Contains("[") And StrResult.Contains("]") Then
                Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(StrResult)
                If users.Count > 0 Then
                    result = users(0)
                End If
            Else
                Dim singleUser As User = JsonConvert.DeserializeObject(Of User)(StrResult)
                ' If keeps the blank User when deserialization yields Nothing, so a JSON null
                ' reply does not become a null return.
                result = If(singleUser, result)
            End If
            ' The same parsing as core_user_create_users applies, so a blank User may hold only a
            ' message. Moodle's reply on success is null, which leaves the blank User.
            Return result
        Catch ex As Exception
            ' As in core_user_create_users, exception text goes into message on the blank User.
            result.message = ex.Message
            Return result
        End Try

    End Function
    ''' <summary>
    ''' Creates one cohort in the system category, with categorytype system and value 0, and returns
    ''' the raw reply or the exception text. The idnumber set here is the key that
    ''' core_cohort_add_cohort_members uses to find the cohort, so this call must come first.
    ''' </summary>
    Public Function core_cohort_create_cohorts(urlHost As String, Token As String, idnumber As String, name As String, description As String) As String
        Dim UrlUser As String
        Dim client As New WebClient()
        UrlUser = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_cohort_create_cohorts&moodlewsrestformat=json&wstoken={0}&cohorts[0][idnumber]={1}&cohorts[0][name]={2}&cohorts[0][description]={3}&cohorts[0][categorytype][type]=system&cohorts[0][categorytype][value]=0", EncodeQueryValue(Token), EncodeQueryValue(idnumber), EncodeQueryValue(name), EncodeQueryValue(description))
        Try
            client.Headers("content-type") = "application/json"
            Dim DataResult As Byte()
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
            DataResult = client.UploadData(UrlUser, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            Return StrResult
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Adds one user to one cohort. The cohort is looked up by idnumber and the user by username,
    ''' so neither numeric id is needed. The username is sent as given, without the lowercasing that
    ''' core_user_create_users applies. The reply or the exception text is returned as a string.
    ''' </summary>
    Public Function core_cohort_add_cohort_members(urlHost As String, Token As String, idnumber As String, username As String) As String
        Dim UrlUser As String
        Dim client As New WebClient()
        UrlUser = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_cohort_add_cohort_members&moodlewsrestformat=json&wstoken={0}&members[0][cohorttype][type]=idnumber&members[0][cohorttype][value]={1}&members[0][usertype][type]=username&members[0][usertype][value]={2}", EncodeQueryValue(Token), EncodeQueryValue(idnumber), EncodeQueryValue(username))
        Try
            client.Headers("content-type") = "application/json"
            Dim DataResult As Byte()
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
            DataResult = client.UploadData(UrlUser, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            Return StrResult
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Queries by lowercased username and returns True when the reply parses to a non-empty list. A
    ''' network failure, or an error object that cannot parse as a list, also yields False, so False
    ''' means either not found or not checkable. A Nothing UserName throws before the Try.
    ''' </summary>
    Public Function CheckExistUser(urlHost As String, Token As String, UserName As String) As Boolean
        Dim Url As String
        Dim client As New WebClient()
        Url = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_user_get_users_by_field&wstoken={0}&values[0]={1}&field=username&moodlewsrestformat=json", EncodeQueryValue(Token), EncodeQueryValue(UserName.ToLower))
        Try
            client.Headers("content-type") = "application/json"
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
            Dim DataResult As Byte()
            DataResult = client.UploadData(Url, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(StrResult)
            If users.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same username query as CheckExistUser and returns the id of the first match. It
    ''' returns 0 both for no match and for any failure, which is also User's default id.
    ''' </summary>
    Public Function GetUserID(urlHost As String, Token As String, UserName As String) As Integer
        Dim Url As String
        Dim client As New WebClient()
        Url = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_user_get_users_by_field&wstoken={0}&values[0]={1}&field=username&moodlewsrestformat=json", EncodeQueryValue(Token), EncodeQueryValue(UserName.ToLower))
        Try
            client.Headers("content-type") = "application/json"
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
            Dim DataResult As Byte()
            DataResult = client.UploadData(Url, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            Dim users As List(Of User) = JsonConvert.DeserializeObject(Of List(Of User))(StrResult)
            If users.Count > 0 Then
                Return users(0).id
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Requests a token for the moodle_mobile_app service from /login/token.php. The returned
    ''' string is the Token argument that the other methods expect. Any exception gives "".
    ''' </summary>
    Public Function getToken(urlHost As String, UserName As String, password As String) As String
        Dim url As String
        Dim client As New WebClient()
        url = urlHost & "/login/token.php?service=moodle_mobile_app&moodlewsrestformat=json"
        Try
            ' This content type matches the key=value&key=value body built next. Encoding each
            ' value keeps an & or = inside a password from splitting the form.
            client.Headers("content-type") = "application/x-www-form-urlencoded"
            ' The user name and password travel in the form body, not in the logged URL.
            Dim dataToUpload As Byte() = System.Text.Encoding.UTF8.GetBytes(String.Format("username={0}&password={1}", EncodeQueryValue(UserName), EncodeQueryValue(password)))
            Dim DataResult As Byte()
            DataResult = client.UploadData(url, "post", dataToUpload)
            Dim StrResult As String = System.Text.Encoding.UTF8.GetString(DataResult)
            ' A reply with a token field fills t.token. An error reply has no such field, so token
            ' keeps its "" default and the method returns "" without reaching the Catch.
            Dim t As Token = JsonConvert.DeserializeObject(Of Token)(StrResult)
            Return t.token
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
''' <summary>
''' A property bag used both to send create data and to receive Json.NET results. Strings default to
''' "" and id to 0, so an unfilled User reads as nothing returned. Property names follow the reply's
''' lowercase JSON field names.
''' </summary>
Public Class User
    Private mid As Integer = 0
    Private musername As String = ""
    Private mpassword As String = ""
    Private mfirstname As String = ""
    Private mlastname As String = ""
    Private mfullname As String = ""
    Private memail As String = ""
    Private mdepartment As String = ""
    Private midnumber As String = ""
    Private mcreatepassword As Integer = 0
    Private mmessage As String = ""
    Public Property id() As Integer
        Get
            Return mid
        End Get
        Set(ByVal Value As Integer)
            mid = Value
        End Set
    End Property
    Public Property username() As String
        Get
            Return musername
        End Get
        Set(ByVal Value As String)
            musername = Value
        End Set
    End Property
    Public Property password() As String
        Get
            Return mpassword
        End Get
        Set(ByVal Value As String)
            mpassword = Value
        End Set
    End Property
    Public Property firstname() As String
        Get
            Return mfirstname
        End Get
        Set(ByVal Value As String)
            mfirstname = Value
        End Set
    End Property
    Public Property lastname() As String
        Get
            Return mlastname
        End Get
        Set(ByVal Value As String)
            mlastname = Value
        End Set
    End Property
    Public Property fullname() As String
        Get
            Return mfullname
        End Get
        Set(ByVal Value As String)
            mfullname = Value
        End Set
    End Property
    Public Property email() As String
        Get
            Return memail
        End Get
        Set(ByVal Value As String)
            memail = Value
        End Set
    End Property
    Public Property department() As String
        Get
            Return mdepartment
        End Get
        Set(ByVal Value As String)
            mdepartment = Value
        End Set
    End Property
    Public Property idnumber() As String
        Get
            Return midnumber
        End Get
        Set(ByVal Value As String)
            midnumber = Value
        End Set
    End Property
    ''' <summary>
    ''' This property is exposed as a String but stored as an Integer. The setter runs CInt, so "1"
    ''' stores 1, while a non-numeric string throws, including during deserialization. It is not
    ''' read when building the create URL, which fixes createpassword=0.
    ''' </summary>
    Public Property createpassword() As String
        Get
            Return CStr(mcreatepassword)
        End Get
        Set(ByVal Value As String)
            mcreatepassword = CInt(Value)
        End Set
    End Property
    ''' <summary>
    ''' On failure, this holds either exception text set in a Catch or the message field of an error
    ''' reply parsed as a User. Otherwise it is "".
    ''' </summary>
    Public Property message() As String
        Get
            Return mmessage
        End Get
        Set(ByVal Value As String)
            mmessage = Value
        End Set
    End Property
End Class
''' <summary>
''' The deserialization target for the token.php reply. Only token is exposed as a property, so only
''' that field is filled from the reply.
''' </summary>
Public Class Token
    Private mtoken As String = ""
    Private mprivatetoken As String = ""
    Public Property token() As String
        Get
            Return mtoken
        End Get
        Set(ByVal Value As String)
            mtoken = Value
        End Set
    End Property
End Class
''' <summary>
''' Holds the exception, errorcode and message fields that a Moodle error reply carries. Each one
''' defaults to "", so an absent field reads as empty.
''' </summary>
Public Class CreateResult
    Private mexception As String = ""
    Private merrorcode As String = ""
    Private mmessage As String = ""
    Public Property exception() As String
        Get
            Return mexception
        End Get
        Set(ByVal Value As String)
            mexception = Value
        End Set
    End Property
    Public Property errorcode() As String
        Get
            Return merrorcode
        End Get
        Set(ByVal Value As String)
            merrorcode = Value
        End Set
    End Property
    Public Property message() As String
        Get
            Return mmessage
        End Get
        Set(ByVal Value As String)
            mmessage = Value
        End Set
    End Property
End Class
