' Wraps Moodle REST web-service calls for course categories, courses, manual enrolment and a
' per-course grade report. Each method builds a server.php URL that carries the function name,
' token and every parameter in the query string. It then POSTs a fixed JSON body with a new
' WebClient and decodes the reply as UTF-8. Replies become a DataTable, either directly through
' the Newtonsoft DataTable converter or through the small classes below, or they come back as raw
' text. The class keeps no fields, so calls need no set order; a caught exception yields Nothing
' or, for enrolment, the exception message.
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Public Class MoodleIntegrationCourse
#Region "Course"
    ''' <summary>
    ''' Lists all categories visible to the token; any exception in the request or the conversion is
    ''' swallowed, so a caller sees only Nothing and no reason.
    ''' </summary>
    Public Function core_course_get_categories(ByVal urlHost As String, ByVal Token As String) As DataTable
        Dim WR As New System.Net.WebClient
        Dim strURL As String = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_course_get_categories&wstoken={0}&moodlewsrestformat=json", Token)
        Try
            With WR
                .Headers("content-type") = "application/json"
                ' The body never changes and carries no parameters; Moodle reads everything from
                ' the query string built above.
                Dim byteRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
                Dim byteResponse As Byte() = .UploadData(strURL, "post", byteRequest)
                Dim strResponse As String = System.Text.Encoding.UTF8.GetString(byteResponse)
                Dim jsonSetting As JsonSerializerSettings = New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Ignore, .NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
                Dim dtResult1 As DataTable = JsonConvert.DeserializeObject(Of DataTable)(strResponse, jsonSetting)
                Return dtResult1
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends core_course_create_courses for a single course, courses[0], placed in categoryid.
    ''' shortname and fullname pass through MoodleIntegrationUser.EncodeQueryValue before they enter
    ''' the URL, while the integer goes in as written.
    ''' </summary>
    Public Function core_course_create_categories(ByVal urlHost As String, ByVal Token As String, ByVal shortname As String, ByVal fullname As String, ByVal categoryid As Integer, ByVal startdate As DateTime, ByVal enddate As DateTime) As DataTable
        Dim WR As New System.Net.WebClient
        ' startdate and enddate are sent as whole seconds since 1970-01-01, as Moodle takes them.
        Dim strURL As String = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_course_create_courses&wstoken={0}&moodlewsrestformat=json&courses[0][shortname]={1}&courses[0][fullname]={2}&courses[0][categoryid]={3}&courses[0][startdate]={4}&courses[0][enddate]={5}", Token, MoodleIntegrationUser.EncodeQueryValue(shortname), MoodleIntegrationUser.EncodeQueryValue(fullname), categoryid, CLng((startdate - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds), CLng((enddate - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds))
        Try
            With WR
                .Headers("content-type") = "application/json"
                Dim byteRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
                Dim byteResponse As Byte() = .UploadData(strURL, "post", byteRequest)
                Dim strResponse As String = System.Text.Encoding.UTF8.GetString(byteResponse)
                Dim jsonSetting As JsonSerializerSettings = New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Ignore, .NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
                Dim dtResult1 As DataTable = JsonConvert.DeserializeObject(Of DataTable)(strResponse, jsonSetting)
                Return dtResult1
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes exactly one course, sent as courseids[0], and returns Moodle's reply text unparsed,
    ''' or Nothing if the request throws.
    ''' </summary>
    Public Function core_course_delete_courses(ByVal urlHost As String, ByVal Token As String, ByVal courseids As Integer) As String
        Dim WR As New System.Net.WebClient
        Dim strURL As String = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_course_delete_courses&wstoken={0}&moodlewsrestformat=json&courseids[0]={1}", Token, courseids)
        Try
            With WR
                .Headers("content-type") = "application/json"
                Dim byteRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
                Dim byteResponse As Byte() = .UploadData(strURL, "post", byteRequest)
                Dim strResponse As String = System.Text.Encoding.UTF8.GetString(byteResponse)
                Return strResponse
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends core_course_create_categories for one category, named name, under the category id
    ''' parent; the reply is converted like the other table results.
    ''' </summary>
    Public Function core_course_create_courses(ByVal urlHost As String, ByVal Token As String, ByVal name As String, ByVal parent As Integer) As DataTable
        Dim WR As New System.Net.WebClient
        Dim strURL As String = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_course_create_categories&wstoken={0}&moodlewsrestformat=json&categories[0][name]={1}&categories[0][parent]={2}", Token, MoodleIntegrationUser.EncodeQueryValue(name), parent)
        Try
            With WR
                .Headers("content-type") = "application/json"
                Dim byteRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
                Dim byteResponse As Byte() = .UploadData(strURL, "post", byteRequest)
                Dim strResponse As String = System.Text.Encoding.UTF8.GetString(byteResponse)
                Dim jsonSetting As JsonSerializerSettings = New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Ignore, .NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
                Dim dtResult1 As DataTable = JsonConvert.DeserializeObject(Of DataTable)(strResponse, jsonSetting)
                Return dtResult1
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Asks for the courses whose category equals id and reduces the reply to a table of id and
    ''' full name only.
    ''' </summary>
    Public Function core_course_get_courses_by_field(ByVal urlHost As String, ByVal Token As String, ByVal id As String) As DataTable
        Dim WR As New System.Net.WebClient
        Dim strURL As String = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=core_course_get_courses_by_field&wstoken={0}&moodlewsrestformat=json&field=category&value={1}", Token, id)
        Try
            With WR
                .Headers("content-type") = "application/json"
                Dim byteRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
                Dim byteResponse As Byte() = .UploadData(strURL, "post", byteRequest)
                Dim strResponse As String = System.Text.Encoding.UTF8.GetString(byteResponse)
                Dim jsonSetting As JsonSerializerSettings = New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Ignore, .NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
                ' JObject.Parse accepts only a top-level JSON object, so a reply of another shape
                ' throws and the method returns Nothing. The string it produces is then
                ' deserialized into objSON.
                Dim o As JObject = JObject.Parse(strResponse)
                Dim ss As String = o.ToString
                Dim objSON = JsonConvert.DeserializeObject(Of objSON)(ss)
                Dim dttable As New DataTable
                ' The column is named "ID" while the loop writes row("id"); DataTable column
                ' lookup falls back to a case-insensitive match, so both refer to this column. The
                ' string id is converted to Integer on assignment, and a non-numeric id throws,
                ' which gives Nothing.
                dttable.Columns.Add("ID", GetType(Integer))
                dttable.Columns.Add("fullname", GetType(String))

                For Each m As Courses In objSON.courses
                    Dim row As DataRow = dttable.NewRow()
                    row("id") = m.id
                    row("fullname") = m.fullname
                    dttable.Rows.Add(row)
                Next

                ' Marks the new rows Unchanged, so GetChanges on the returned table finds nothing
                ' pending.
                dttable.AcceptChanges()
                Return dttable
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Enrols one user in courseid with roleid through manual enrolment. On failure it returns
    ''' ex.Message instead of Nothing, so a non-empty result alone does not mean the call succeeded.
    ''' </summary>
    Public Function enrol_manual_enrol_users(ByVal urlHost As String, ByVal Token As String, ByVal roleid As Integer, ByVal userid As Integer, ByVal courseid As Integer) As String
        Dim WR As New System.Net.WebClient
        Dim strURL As String = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=enrol_manual_enrol_users&moodlewsrestformat=json&wstoken={0}&enrolments[0][roleid]={1}&enrolments[0][userid]={2}&enrolments[0][courseid]={3}", Token, roleid, userid, courseid)
        Try
            With WR
                .Headers("content-type") = "application/json"
                Dim byteRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
                Dim byteResponse As Byte() = .UploadData(strURL, "post", byteRequest)
                Dim strResponse As String = System.Text.Encoding.UTF8.GetString(byteResponse)
                Return strResponse
            End With
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same request shape and error convention as enrol_manual_enrol_users, but it removes the
    ''' enrolment.
    ''' </summary>
    Public Function enrol_manual_unenrol_users(ByVal urlHost As String, ByVal Token As String, ByVal roleid As Integer, ByVal userid As Integer, ByVal courseid As Integer) As String
        Dim WR As New System.Net.WebClient
        Dim strURL As String = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=enrol_manual_unenrol_users&moodlewsrestformat=json&wstoken={0}&enrolments[0][roleid]={1}&enrolments[0][userid]={2}&enrolments[0][courseid]={3}", Token, roleid, userid, courseid)
        Try
            With WR
                .Headers("content-type") = "application/json"
                Dim byteRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
                Dim byteResponse As Byte() = .UploadData(strURL, "post", byteRequest)
                Dim strResponse As String = System.Text.Encoding.UTF8.GetString(byteResponse)
                Return strResponse
            End With
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
#End Region
End Class
#Region "Account"
Public Class Account

    Property warnings As String
    Property courses As String
End Class
''' <summary>
''' One entry of the courses array. Newtonsoft matches JSON keys to these properties without regard
''' to case, and id stays a string until it is written into the Integer column.
''' </summary>
Public Class Courses
    Property id As String
    Property fullname As String
End Class
''' <summary>
''' Matches a reply of the form {"courses":[...]}. If that key is absent, courses stays Nothing and
''' the loop over it throws, which makes the caller return Nothing.
''' </summary>
Public Class objSON
    Property courses As List(Of Courses)
End Class
#End Region

#Region "Report"
Public Class MoodleIntegrationReport
    Sub New()

    End Sub

    ''' <summary>
    ''' Adds grade columns to dtSinhVien and fills them per student. The same table comes back on
    ''' success; on failure its filter is cleared and Nothing comes back.
    ''' </summary>
    Public Function gradereport_user_get_grade_items(ByVal urlHost As String, ByVal Token As String, ByVal courseid As String, ByRef dtSinhVien As DataTable, ByRef DiemTP As List(Of Gradeitems)) As DataTable
        ' DiemTP is ByRef and receives the first user's grade item list, so the caller can map
        ' each DiemTP<id> column back to an item name. Everything else is written into dtSinhVien
        ' in place.
        Dim WR As New System.Net.WebClient
        Dim strURL As String = String.Format(urlHost & "/webservice/rest/server.php?wsfunction=gradereport_user_get_grade_items&wstoken={0}&moodlewsrestformat=json&courseid={1}", Token, courseid)
        Try
            ' Without an ID column no request is sent, and the table comes back unchanged apart
            ' from the filter reset and AcceptChanges below.
            If dtSinhVien.Columns.Contains("ID") Then
                With WR
                    .Headers("content-type") = "application/json"
                    Dim byteRequest As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject("", Formatting.Indented))
                    Dim byteResponse As Byte() = .UploadData(strURL, "post", byteRequest)
                    Dim strResponse As String = System.Text.Encoding.UTF8.GetString(byteResponse)

                    Dim jsonSetting As JsonSerializerSettings = New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.Ignore, .NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
                    Dim o As JObject = JObject.Parse(strResponse)
                    Dim ss As String = o.ToString
                    Dim grades = JsonConvert.DeserializeObject(Of ListUsergrades)(ss)
                    ' The DiemTP columns come only from the first user's grade items. If a later
                    ' user has a manual item id that is not among them, the assignment throws and
                    ' the method returns Nothing, the table left partly filled.
                    If grades.usergrades.Count > 0 Then
                        DiemTP = grades.usergrades(0).gradeitems
                        For Each m As Gradeitems In DiemTP
                            If m.itemtype = "manual" Then
                                ' Each manual item becomes a Double column named "DiemTP" plus its
                                ' id, for example DiemTP12. A second call on the same table tries
                                ' to add the columns again, and the duplicate-name exception makes
                                ' it return Nothing.
                                dtSinhVien.Columns.Add("DiemTP" & m.id.ToString, GetType(Double))
                            End If
                        Next
                        ' Added once, and only when there is at least one user; with an empty
                        ' usergrades no columns are added and the loop below does nothing.
                        dtSinhVien.Columns.Add("TongDiem", GetType(Double))
                    End If
                    For Each m As Usergrades In grades.usergrades
                        ' For userid "42" the filter is "Id=42", which matches the ID column
                        ' without regard to case. A user with no matching student row is skipped,
                        ' and when rows match only the first one in the view is filled.
                        dtSinhVien.DefaultView.RowFilter = "Id=" & m.userid.ToString
                        If dtSinhVien.DefaultView.Count > 0 Then
                            For Each n As Gradeitems In m.gradeitems
                                If n.itemtype = "manual" Then
                                    ' graderaw is a string that is converted into the Double
                                    ' column. A missing grade is Nothing, and the If maps it to
                                    ' DBNull so the cell is left empty.
                                    dtSinhVien.DefaultView(0)("DiemTP" & n.id.ToString) = If(n.graderaw, DBNull.Value)
                                Else
                                    ' Every non-manual item writes this same cell, so the last one
                                    ' in the list wins. For example, items manual 12 with "7.5"
                                    ' and a course total with "8" give DiemTP12 = 7.5 and TongDiem
                                    ' = 8.
                                    dtSinhVien.DefaultView(0)("TongDiem") = If(n.graderaw, DBNull.Value)
                                End If
                            Next
                        End If
                    Next
                End With
            End If
            ' Clearing the filter matters because RowFilter stays on the table's shared
            ' DefaultView. Without this, the caller's default view would show only the last
            ' student matched.
            dtSinhVien.DefaultView.RowFilter = ""
            dtSinhVien.AcceptChanges()
            Return dtSinhVien
        Catch ex As Exception
            dtSinhVien.DefaultView.RowFilter = ""
            Return Nothing
        End Try
    End Function
End Class
''' <summary>
''' Matches the top-level reply {"usergrades":[...]}; a reply without that key leaves usergrades
''' Nothing, and the Count check throws.
''' </summary>
Public Class ListUsergrades
    Property usergrades As List(Of Usergrades)
End Class
''' <summary>
''' One user's block in the reply; only userid and gradeitems are read by the report.
''' </summary>
Public Class Usergrades
    Property courseid As String
    Property userid As String
    Property userfullname As String
    Property useridnumber As String
    Property maxdepth As String
    Property gradeitems As List(Of Gradeitems)
End Class
''' <summary>
''' One grade item. The report reads itemtype only to test for "manual", and graderaw holds the raw
''' grade as text, or Nothing when the user has no grade.
''' </summary>
Public Class Gradeitems
    Property id As String
    Property itemname As String
    Property itemtype As String
    Property idnumber As String
    Property categoryid As String
    Property weightraw As String
    Property graderaw As String
    Property feedback As String
End Class
#End Region
