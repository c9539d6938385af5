' Part of the stand-in servers: a Moodle site's /login/token.php and /webservice/rest/server.php
' for the web-service functions GarviLin.UniLibrary calls, following Moodle's documented parameters,
' reply shapes and error objects. Its state (accounts, users, roles, categories, courses,
' enrolments, role assignments, cohorts, grade items and grades) starts from moodle.json.

''' <summary>Moodle's error object, {"exception", "errorcode", "message"}.</summary>
Public Class MoodleError
    Inherits Exception
    Public ReadOnly Reply As JObject

    Public Sub New(ByVal exceptionName As String, ByVal errorcode As String, ByVal message As String, Optional ByVal debuginfo As String = Nothing)
        MyBase.New(message)
        Reply = New JObject From {{"exception", exceptionName}, {"errorcode", errorcode}, {"message", message}}
        If debuginfo IsNot Nothing Then Reply("debuginfo") = debuginfo
    End Sub

    Public Shared Function Invalid(ByVal debuginfo As String) As MoodleError
        Return New MoodleError("invalid_parameter_exception", "invalidparameter", "Invalid parameter value detected", debuginfo)
    End Function

    Public Shared Function Missing(ByVal table As String) As MoodleError
        Return New MoodleError("dml_missing_record_exception", "invalidrecord", "Can't find data record in database table " & table & ".")
    End Function
End Class

Public Class MoodleSite
    Public ReadOnly Property State As JObject
    Private ReadOnly mTokens As New Dictionary(Of String, String)

    ''' <summary>The top-level parameters each function takes; Moodle refuses any other key.</summary>
    Private Shared ReadOnly mParameters As New Dictionary(Of String, String()) From {
        {"core_user_create_users", {"users"}}, {"core_user_get_users_by_field", {"field", "values"}},
        {"core_user_delete_users", {"userids"}}, {"core_role_assign_roles", {"assignments"}},
        {"core_cohort_create_cohorts", {"cohorts"}}, {"core_cohort_add_cohort_members", {"members"}},
        {"core_course_get_categories", {"criteria", "addsubcategories"}}, {"core_course_create_categories", {"categories"}},
        {"core_course_create_courses", {"courses"}}, {"core_course_get_courses_by_field", {"field", "value"}},
        {"core_course_delete_courses", {"courseids"}}, {"enrol_manual_enrol_users", {"enrolments"}},
        {"enrol_manual_unenrol_users", {"enrolments"}}, {"gradereport_user_get_grade_items", {"courseid", "userid", "groupid"}}}

    Public Sub New(ByVal dataFile As String)
        State = JObject.Parse(IO.File.ReadAllText(dataFile))
    End Sub

    ''' <summary>
    ''' Moodle's login/token.php also requires a service parameter and fails without it, and it
    ''' hands back the user's existing token for that service. This stub ignores any service and
    ''' issues a fresh random token on every successful login. Tokens live only in this object's
    ''' memory.
    ''' </summary>
    Public Function Login(ByVal p As Dictionary(Of String, String)) As String
        Dim account = Table("accounts").FirstOrDefault(Function(a) a.Value(Of String)("username") = Param(p, "username") AndAlso a.Value(Of String)("password") = Param(p, "password"))
        If account Is Nothing Then
            Return New JObject From {{"error", "Invalid login, please try again"}, {"errorcode", "invalidlogin"}, {"stacktrace", Nothing}, {"debuginfo", Nothing}, {"reproductionlink", Nothing}}.ToString(Formatting.None)
        End If
        Dim token = Guid.NewGuid().ToString("N")
        mTokens(token) = account.Value(Of String)("username")
        Return New JObject From {{"token", token}, {"privatetoken", Nothing}}.ToString(Formatting.None)
    End Function

    Public Function Execute(ByVal p As Dictionary(Of String, String)) As String
        Try
            If Not mTokens.ContainsKey(Param(p, "wstoken")) Then Throw New MoodleError("moodle_exception", "invalidtoken", "Invalid token - token not found")
            Dim taken As String() = Nothing
            If mParameters.TryGetValue(Param(p, "wsfunction"), taken) Then
                Dim unexpected = p.Keys.Select(Function(k) k.Split("["c)(0)).Distinct().Where(Function(k) Not taken.Contains(k) AndAlso
                    Not {"wstoken", "wsfunction", "moodlewsrestformat"}.Contains(k) AndAlso Not k.StartsWith("moodlewssetting")).ToList()
                If unexpected.Count > 0 Then Throw MoodleError.Invalid("Unexpected keys (" & String.Join(", ", unexpected) & ") detected in parameter array.")
            End If
            Dim result As JToken
            Select Case Param(p, "wsfunction")
                Case "core_user_create_users" : result = CreateUsers(p)
                Case "core_user_get_users_by_field" : result = GetUsersByField(p)
                Case "core_user_delete_users" : result = DeleteUsers(p)
                Case "core_role_assign_roles" : result = AssignRoles(p)
                Case "core_cohort_create_cohorts" : result = CreateCohorts(p)
                Case "core_cohort_add_cohort_members" : result = AddCohortMembers(p)
                ' Moodle filters categories by the criteria parameter. Here criteria and
                ' addsubcategories pass the key check but are ignored, so every category is
                ' returned.
                Case "core_course_get_categories" : result = New JArray(Table("categories").Select(AddressOf CategoryView))
                Case "core_course_create_categories" : result = CreateCategories(p)
                Case "core_course_create_courses" : result = CreateCourses(p)
                Case "core_course_get_courses_by_field" : result = GetCoursesByField(p)
                Case "core_course_delete_courses" : result = DeleteCourses(p)
                Case "enrol_manual_enrol_users" : result = EnrolUsers(p)
                Case "enrol_manual_unenrol_users" : result = UnenrolUsers(p)
                Case "gradereport_user_get_grade_items" : result = GradeItems(p)
                Case Else : Throw MoodleError.Missing("external_functions")
            End Select
            Return If(result Is Nothing, "null", result.ToString(Formatting.None))
        Catch ex As MoodleError
            Return ex.Reply.ToString(Formatting.None)
        End Try
    End Function

#Region "Users and cohorts"
    Private Function CreateUsers(ByVal p As Dictionary(Of String, String)) As JArray
        Dim created As New JArray
        For Each u In Items(p, "users")
            Dim username = Required(u, "username")
            If FindBy("users", "username", username) IsNot Nothing Then Throw MoodleError.Invalid("Username already exists: " & username)
            ' Moodle requires a password unless createpassword is set, and checks it against the
            ' site's password policy. This stub takes a missing password as an empty string and
            ' checks nothing.
            Dim user As New JObject From {{"id", NewId("users")}, {"username", username}, {"password", If(Optional_(u, "password"), "")},
                {"firstname", Required(u, "firstname")}, {"lastname", Required(u, "lastname")}, {"email", Required(u, "email")},
                {"department", If(Optional_(u, "department"), "")}, {"idnumber", If(Optional_(u, "idnumber"), "")}, {"auth", If(Optional_(u, "auth"), "manual")}}
            Insert("users", user)
            created.Add(New JObject From {{"id", user("id")}, {"username", username}})
        Next
        Return created
    End Function

    Private Function GetUsersByField(ByVal p As Dictionary(Of String, String)) As JArray
        Dim field = Param(p, "field")
        If Not {"id", "idnumber", "username", "email"}.Contains(field) Then Throw MoodleError.Invalid("Invalid field: " & field)
        Dim values = p.Where(Function(kv) kv.Key.StartsWith("values[")).Select(Function(kv) kv.Value).ToList()
        Return New JArray(Table("users").Where(Function(u) values.Contains(u.Value(Of String)(field))).Select(
            Function(u) New JObject From {{"id", u("id")}, {"username", u("username")}, {"firstname", u("firstname")}, {"lastname", u("lastname")},
                {"fullname", FullName(u)}, {"email", u("email")}, {"department", u("department")}, {"idnumber", u("idnumber")},
                {"auth", u("auth")}, {"suspended", False}, {"confirmed", True}}))
    End Function

    Private Function DeleteUsers(ByVal p As Dictionary(Of String, String)) As JToken
        For Each id In p.Where(Function(kv) kv.Key.StartsWith("userids[")).Select(Function(kv) ToInt(kv.Value, "userids"))
            Find("users", id, "user").Remove()
            For Each list In {"enrolments", "roleassignments", "cohortmembers"}
                RemoveWhere(list, Function(r) r.Value(Of Integer)("userid") = id)
            Next
        Next
        Return Nothing
    End Function

    Private Function AssignRoles(ByVal p As Dictionary(Of String, String)) As JToken
        For Each a In Items(p, "assignments")
            Dim roleid = ToInt(Required(a, "roleid"), "roleid")
            Dim userid = ToInt(Required(a, "userid"), "userid")
            Find("roles", roleid, "role")
            Find("users", userid, "user")
            Dim level = If(Optional_(a, "contextlevel"), "system")
            Dim instanceid = ToInt(If(Optional_(a, "instanceid"), "0"), "instanceid")
            ' Moodle also accepts contextid and the module and block context levels. Here
            ' contextid is ignored, a missing level counts as system, and module or block fail as
            ' an invalid context level.
            Select Case level
                Case "user" : Find("users", instanceid, "user")
                Case "course" : Find("courses", instanceid, "course")
                Case "coursecat" : Find("categories", instanceid, "course_categories")
                Case "system"
                Case Else : Throw MoodleError.Invalid("Invalid context level: " & level)
            End Select
            Insert("roleassignments", New JObject From {{"roleid", roleid}, {"userid", userid}, {"contextlevel", level}, {"instanceid", instanceid}})
        Next
        Return Nothing
    End Function

    Private Function CreateCohorts(ByVal p As Dictionary(Of String, String)) As JArray
        Dim created As New JArray
        For Each c In Items(p, "cohorts")
            Dim idnumber = Required(c, "idnumber")
            If FindBy("cohorts", "idnumber", idnumber) IsNot Nothing Then Throw MoodleError.Invalid("Cohort idnumber already exists: " & idnumber)
            Dim type = Required(c, "categorytype.type")
            If Not {"id", "idnumber", "system"}.Contains(type) Then Throw MoodleError.Invalid("Invalid category type: " & type)
            Dim cohort As New JObject From {{"id", NewId("cohorts")}, {"name", Required(c, "name")}, {"idnumber", idnumber},
                {"description", If(Optional_(c, "description"), "")}, {"descriptionformat", 1}, {"visible", True}, {"theme", Nothing}}
            Insert("cohorts", cohort)
            created.Add(cohort)
        Next
        Return created
    End Function

    Private Function AddCohortMembers(ByVal p As Dictionary(Of String, String)) As JObject
        Dim warnings As New JArray
        For Each m In Items(p, "members")
            Dim cohort = FindBy("cohorts", Required(m, "cohorttype.type"), Required(m, "cohorttype.value"))
            Dim user = FindBy("users", Required(m, "usertype.type"), Required(m, "usertype.value"))
            If cohort Is Nothing OrElse user Is Nothing Then
                Dim what = If(cohort Is Nothing, "cohort", "user")
                warnings.Add(New JObject From {{"item", what}, {"itemid", 0}, {"warningcode", "1"}, {"message", "invalid parameter: " & what & "=" & m(what & "type.value")}})
            Else
                Insert("cohortmembers", New JObject From {{"cohortid", cohort("id")}, {"userid", user("id")}})
            End If
        Next
        Return New JObject From {{"warnings", warnings}}
    End Function
#End Region

#Region "Categories, courses and enrolments"
    Private Function CategoryView(ByVal c As JObject) As JObject
        Dim path = "/" & c.Value(Of String)("id")
        Dim parent = c.Value(Of Integer)("parent")
        While parent <> 0
            path = "/" & parent & path
            parent = Find("categories", parent, "course_categories").Value(Of Integer)("parent")
        End While
        Return New JObject From {{"id", c("id")}, {"name", c("name")}, {"idnumber", c("idnumber")}, {"description", c("description")},
            {"descriptionformat", 1}, {"parent", c("parent")}, {"sortorder", 10000 * c.Value(Of Integer)("id")},
            {"coursecount", Table("courses").Count(Function(x) x.Value(Of Integer)("categoryid") = c.Value(Of Integer)("id"))},
            {"visible", 1}, {"visibleold", 1}, {"timemodified", 0}, {"depth", path.Count(Function(ch) ch = "/"c)}, {"path", path}, {"theme", ""}}
    End Function

    Private Function CreateCategories(ByVal p As Dictionary(Of String, String)) As JArray
        Dim created As New JArray
        For Each c In Items(p, "categories")
            Dim parent = ToInt(If(Optional_(c, "parent"), "0"), "parent")
            If parent <> 0 Then Find("categories", parent, "course_categories")
            Dim category As New JObject From {{"id", NewId("categories")}, {"name", Required(c, "name")}, {"parent", parent},
                {"idnumber", If(Optional_(c, "idnumber"), "")}, {"description", If(Optional_(c, "description"), "")}}
            Insert("categories", category)
            created.Add(New JObject From {{"id", category("id")}, {"name", category("name")}})
        Next
        Return created
    End Function

    Private Function CreateCourses(ByVal p As Dictionary(Of String, String)) As JArray
        Dim created As New JArray
        For Each c In Items(p, "courses")
            Dim shortname = Required(c, "shortname")
            If FindBy("courses", "shortname", shortname) IsNot Nothing Then Throw New MoodleError("moodle_exception", "shortnametaken", "Short name is already used for another course (" & shortname & ")")
            Dim categoryid = ToInt(Required(c, "categoryid"), "categoryid")
            Find("categories", categoryid, "course_categories")
            Dim course As New JObject From {{"id", NewId("courses")}, {"fullname", Required(c, "fullname")}, {"shortname", shortname}, {"categoryid", categoryid},
                {"startdate", ToInt(If(Optional_(c, "startdate"), "0"), "startdate")}, {"enddate", ToInt(If(Optional_(c, "enddate"), "0"), "enddate")}}
            Insert("courses", course)
            created.Add(New JObject From {{"id", course("id")}, {"shortname", shortname}})
        Next
        Return created
    End Function

    Private Function GetCoursesByField(ByVal p As Dictionary(Of String, String)) As JObject
        Dim field = If(Optional_(p, "field"), "")
        Dim value = If(Optional_(p, "value"), "")
        ' Moodle's core_course_get_courses_by_field also accepts ids and idnumber. This stub
        ' refuses them as an invalid field name. An empty field returns every course, as in
        ' Moodle.
        Dim column = If(field = "category", "categoryid", field)
        If Not {"", "id", "shortname", "categoryid"}.Contains(column) Then Throw MoodleError.Invalid("Invalid field name: " & field)
        Dim courses = Table("courses").Where(Function(c) field = "" OrElse c.Value(Of String)(column) = value).Select(
            Function(c) New JObject From {{"id", c("id")}, {"fullname", c("fullname")}, {"displayname", c("fullname")}, {"shortname", c("shortname")},
                {"categoryid", c("categoryid")}, {"categoryname", Find("categories", c.Value(Of Integer)("categoryid"), "course_categories")("name")},
                {"summary", ""}, {"summaryformat", 1}, {"startdate", c("startdate")}, {"enddate", c("enddate")}, {"visible", 1}})
        Return New JObject From {{"courses", New JArray(courses)}, {"warnings", New JArray}}
    End Function

    Private Function DeleteCourses(ByVal p As Dictionary(Of String, String)) As JObject
        Dim warnings As New JArray
        For Each id In p.Where(Function(kv) kv.Key.StartsWith("courseids[")).Select(Function(kv) ToInt(kv.Value, "courseids"))
            Dim course = Table("courses").FirstOrDefault(Function(c) c.Value(Of Integer)("id") = id)
            If course Is Nothing Then
                warnings.Add(New JObject From {{"item", "course"}, {"itemid", id}, {"warningcode", "unknowncourseidnumber"}, {"message", "Unknown course ID " & id}})
            Else
                course.Remove()
                RemoveWhere("enrolments", Function(e) e.Value(Of Integer)("courseid") = id)
                RemoveWhere("gradeitems", Function(g) g.Value(Of Integer)("courseid") = id)
            End If
        Next
        Return New JObject From {{"warnings", warnings}}
    End Function

    Private Function EnrolUsers(ByVal p As Dictionary(Of String, String)) As JToken
        ' Keys such as timestart, timeend and suspend inside an enrolment pass the top-level key
        ' check but are ignored, whereas Moodle applies them.
        For Each e In Items(p, "enrolments")
            Dim roleid = ToInt(Required(e, "roleid"), "roleid")
            Dim userid = ToInt(Required(e, "userid"), "userid")
            Dim courseid = ToInt(Required(e, "courseid"), "courseid")
            Find("roles", roleid, "role")
            Find("users", userid, "user")
            Find("courses", courseid, "course")
            RemoveWhere("enrolments", Function(x) x.Value(Of Integer)("userid") = userid AndAlso x.Value(Of Integer)("courseid") = courseid)
            Insert("enrolments", New JObject From {{"userid", userid}, {"courseid", courseid}, {"roleid", roleid}})
        Next
        Return Nothing
    End Function

    Private Function UnenrolUsers(ByVal p As Dictionary(Of String, String)) As JToken
        For Each e In Items(p, "enrolments")
            Dim userid = ToInt(Required(e, "userid"), "userid")
            Dim courseid = ToInt(Required(e, "courseid"), "courseid")
            Find("users", userid, "user")
            Find("courses", courseid, "course")
            RemoveWhere("enrolments", Function(x) x.Value(Of Integer)("userid") = userid AndAlso x.Value(Of Integer)("courseid") = courseid)
        Next
        Return Nothing
    End Function
#End Region

#Region "Grades"
    ''' <summary>
    ''' One usergrades entry per enrolled user. The course total is worked out as Moodle's default
    ''' (natural) aggregation does it: the sum of the user's grades in the course's other items, null
    ''' when the user has none.
    ''' </summary>
    Private Function GradeItems(ByVal p As Dictionary(Of String, String)) As JObject
        Dim courseid = ToInt(Required(p, "courseid"), "courseid")
        Dim onlyUser = ToInt(If(Optional_(p, "userid"), "0"), "userid")
        Find("courses", courseid, "course")
        Dim items = Table("gradeitems").Where(Function(g) g.Value(Of Integer)("courseid") = courseid).ToList()
        Dim usergrades As New JArray
        ' The groupid parameter is accepted but ignored, so every enrolled user is reported.
        ' Moodle limits the report to that group's members.
        For Each enrolment In Table("enrolments").Where(Function(e) e.Value(Of Integer)("courseid") = courseid AndAlso (onlyUser = 0 OrElse e.Value(Of Integer)("userid") = onlyUser))
            Dim user = Find("users", enrolment.Value(Of Integer)("userid"), "user")
            Dim userItems As New JArray
            For Each item In items
                Dim grade As Double? = Nothing
                If item.Value(Of String)("itemtype") = "course" Then
                    Dim given = items.Where(Function(i) i.Value(Of String)("itemtype") <> "course").Select(Function(i) GradeOf(i, user)).Where(Function(g) g.HasValue).ToList()
                    If given.Count > 0 Then grade = given.Sum()
                Else
                    grade = GradeOf(item, user)
                End If
                userItems.Add(New JObject From {{"id", item("id")}, {"itemname", item("itemname")}, {"itemtype", item("itemtype")}, {"idnumber", item("idnumber")},
                    {"categoryid", item("categoryid")}, {"graderaw", If(grade.HasValue, New JValue(grade.Value), JValue.CreateNull())},
                    {"gradeformatted", If(grade.HasValue, grade.Value.ToString("0.00", Globalization.CultureInfo.InvariantCulture), "-")},
                    {"grademin", 0}, {"grademax", item("grademax")}, {"feedback", ""}})
            Next
            usergrades.Add(New JObject From {{"courseid", courseid}, {"userid", user("id")}, {"userfullname", FullName(user)},
                {"useridnumber", user("idnumber")}, {"maxdepth", 2}, {"gradeitems", userItems}})
        Next
        Return New JObject From {{"usergrades", usergrades}, {"warnings", New JArray}}
    End Function

    Private Function GradeOf(ByVal item As JObject, ByVal user As JObject) As Double?
        Dim grade = Table("grades").FirstOrDefault(Function(g) g.Value(Of Integer)("itemid") = item.Value(Of Integer)("id") AndAlso g.Value(Of Integer)("userid") = user.Value(Of Integer)("id"))
        Return If(grade Is Nothing, CType(Nothing, Double?), grade.Value(Of Double)("grade"))
    End Function
#End Region

#Region "Helpers"
    Private Function Table(ByVal name As String) As IEnumerable(Of JObject)
        If State(name) Is Nothing Then State(name) = New JArray
        Return CType(State(name), JArray).Cast(Of JObject)()
    End Function

    Private Sub Insert(ByVal name As String, ByVal row As JObject)
        Table(name)
        CType(State(name), JArray).Add(row)
    End Sub

    Private Function NewId(ByVal name As String) As Integer
        Return Table(name).Select(Function(r) r.Value(Of Integer)("id")).DefaultIfEmpty(0).Max() + 1
    End Function

    Private Function Find(ByVal name As String, ByVal id As Integer, ByVal moodleTable As String) As JObject
        Dim row = Table(name).FirstOrDefault(Function(r) r.Value(Of Integer)("id") = id)
        If row Is Nothing Then Throw MoodleError.Missing(moodleTable)
        Return row
    End Function

    Private Function FindBy(ByVal name As String, ByVal field As String, ByVal value As String) As JObject
        Return Table(name).FirstOrDefault(Function(r) r.Value(Of String)(field) = value)
    End Function

    Private Sub RemoveWhere(ByVal name As String, ByVal match As Func(Of JObject, Boolean))
        For Each row In Table(name).Where(match).ToList()
            row.Remove()
        Next
    End Sub

    Private Shared Function FullName(ByVal user As JObject) As String
        Return user.Value(Of String)("firstname") & " " & user.Value(Of String)("lastname")
    End Function

    Private Shared Function Param(ByVal p As Dictionary(Of String, String), ByVal key As String) As String
        Return If(Optional_(p, key), "")
    End Function

    Private Shared Function Optional_(ByVal p As Dictionary(Of String, String), ByVal key As String) As String
        Dim value As String = Nothing
        p.TryGetValue(key, value)
        Return value
    End Function

    Private Shared Function Required(ByVal p As Dictionary(Of String, String), ByVal key As String) As String
        Dim value = Optional_(p, key)
        If value Is Nothing Then Throw MoodleError.Invalid("Missing required key in single structure: " & key)
        Return value
    End Function

    Private Shared Function ToInt(ByVal value As String, ByVal key As String) As Integer
        Dim result As Integer
        If Not Integer.TryParse(value, result) Then Throw MoodleError.Invalid(key & " => Invalid parameter value detected: Invalid external api parameter: the value is """ & value & """, the server was expecting ""int"" type")
        Return result
    End Function

    ''' <summary>
    ''' The structures of a list parameter: users[0][username] and users[0][a][b] become the entries
    ''' "username" and "a.b" of the first structure. A missing list is a missing required key.
    ''' </summary>
    Private Shared Function Items(ByVal p As Dictionary(Of String, String), ByVal name As String) As List(Of Dictionary(Of String, String))
        Dim found As New SortedDictionary(Of Integer, Dictionary(Of String, String))
        For Each kv In p
            Dim m = Text.RegularExpressions.Regex.Match(kv.Key, "^" & name & "\[(\d+)\]\[(.+)\]$")
            If m.Success Then
                Dim index = CInt(m.Groups(1).Value)
                If Not found.ContainsKey(index) Then found(index) = New Dictionary(Of String, String)
                found(index)(m.Groups(2).Value.Replace("][", ".")) = kv.Value
            End If
        Next
        If found.Count = 0 Then Throw MoodleError.Invalid("Missing required key in single structure: " & name)
        Return found.Values.ToList()
    End Function
#End Region
End Class
