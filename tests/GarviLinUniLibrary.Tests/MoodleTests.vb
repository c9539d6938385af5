Imports Newtonsoft.Json.Linq

Public Class MoodleTests
    Private ReadOnly mUsers As New MoodleIntegrationUser
    Private ReadOnly mCourses As New MoodleIntegrationCourse

    Private Shared Function Rows(ByVal name As String) As IEnumerable(Of JObject)
        Return Server.Moodle.State(name).Cast(Of JObject)()
    End Function

    <Fact>
    Public Sub GetTokenSignsInAndRefusesAWrongPassword()
        ' A token is 32 lowercase hex digits, and a wrong password gives an empty string, not an
        ' exception.
        Assert.Matches("^[0-9a-f]{32}$", MoodleToken())
        Assert.Equal("", mUsers.getToken(Server.Url, "wsadmin", "wrong"))
        ' The admin password, URL-encoded, appears in no logged path or query, so getToken must
        ' send it in the request body, which Requests never records.
        Assert.DoesNotContain(Server.Requests, Function(r) r.Contains("Moodle%402024"))
    End Sub

    <Fact>
    Public Sub UsersAreCreatedFoundAndDeleted()
        Dim token = MoodleToken()
        ' Usernames are given in mixed case, and passwords hold an &, which would split the form
        ' if it were not encoded.
        Dim created = {"A", "B"}.Select(Function(s) mUsers.core_user_create_users(Server.Url, token, New User With {
            .username = "SVU" & s, .password = "Pa&ss" & s, .firstname = "Hà " & s, .lastname = "Phạm", .email = "svu" & s & "@x.example", .department = "CNTT", .idnumber = "U" & s})).ToArray()
        Assert.All(created, Sub(u) Assert.True(u.id > 0))
        ' The returned username is the lowercased one, svub.
        Assert.Equal("svub", created(1).username)
        ' The stored password keeps its &, so it crossed the form intact.
        Assert.Equal("Pa&ssA", Rows("users").Single(Function(u) u.Value(Of String)("username") = "svua").Value(Of String)("password"))
        For Each u In created
            ' Each user is looked up by idnumber, rebuilt from the last letter of the username:
            ' svua gives UA.
            Dim dt = mUsers.core_user_get_users_by_field(Server.Url, token, "U" & u.username.Last.ToString.ToUpper)
            Assert.Equal(u.id, CInt(dt.Rows.Cast(Of DataRow).Single()("id")))
            Assert.Equal("Hà " & u.username.Last.ToString.ToUpper & " Phạm", dt.Rows(0)("fullname"))
            ' The result table carries a Boolean Chon column besides the user fields.
            Assert.Equal(GetType(Boolean), dt.Columns("Chon").DataType)
        Next

        ' A second svua fails with id 0 and Moodle's message instead of an exception.
        Dim again = mUsers.core_user_create_users(Server.Url, token, New User With {.username = "svua", .firstname = "X", .lastname = "Y", .email = "z@x.example"})
        Assert.Equal(0, again.id)
        Assert.Equal("Invalid parameter value detected", again.message)

        ' SvuA and SVUA both find the user stored as svua; once it is deleted the same calls give
        ' False and 0.
        Assert.True(mUsers.CheckExistUser(Server.Url, token, "SvuA"))
        Assert.Equal(created(0).id, mUsers.GetUserID(Server.Url, token, "SVUA"))
        ' A successful delete returns the literal JSON null, and deleting again returns an error
        ' naming invalidrecord.
        Assert.Equal("null", mUsers.core_user_delete_users(Server.Url, token, created(0).id))
        Assert.False(mUsers.CheckExistUser(Server.Url, token, "svua"))
        Assert.Equal(0, mUsers.GetUserID(Server.Url, token, "svua"))
        Assert.Contains("invalidrecord", mUsers.core_user_delete_users(Server.Url, token, created(0).id))
        Assert.Null(mUsers.core_user_get_users_by_field(Server.Url, "badtoken", "UB"))
    End Sub

    <Fact>
    Public Sub RolesAndCohortsAreAssigned()
        Dim token = MoodleToken()
        ' Assigns role 1 to user 5. Success is id 0 with an empty message, and the stored row has
        ' the system context level.
        Dim assigned = mUsers.core_role_assign_roles(Server.Url, token, 5, 1)
        Assert.Equal({0, ""}, {assigned.id, assigned.message})
        Assert.Contains(Rows("roleassignments"), Function(a) a.Value(Of Integer)("userid") = 5 AndAlso a.Value(Of Integer)("roleid") = 1 AndAlso a.Value(Of String)("contextlevel") = "system")
        Assert.Equal("Can't find data record in database table role.", mUsers.core_role_assign_roles(Server.Url, token, 5, 99).message)

        ' The cohort comes back as a JSON array. Members are then added by the cohort's idnumber
        ' K65 and a username, and sv003 is stored as user 5.
        Dim cohort = JArray.Parse(mUsers.core_cohort_create_cohorts(Server.Url, token, "K65", "Khóa 65", "Sinh viên khóa 65"))
        Assert.Equal("Khóa 65", cohort(0).Value(Of String)("name"))
        Assert.Equal("{""warnings"":[]}", mUsers.core_cohort_add_cohort_members(Server.Url, token, "K65", "sv003"))
        Assert.Contains(Rows("cohortmembers"), Function(m) m("cohortid").Equals(cohort(0)("id")) AndAlso m.Value(Of Integer)("userid") = 5)
        Assert.Contains("invalid parameter: user=nobody", mUsers.core_cohort_add_cohort_members(Server.Url, token, "K65", "nobody"))
    End Sub

    <Fact>
    Public Sub CategoriesAndCoursesAreCreatedListedAndDeleted()
        Dim token = MoodleToken()
        Assert.Contains(mCourses.core_course_get_categories(Server.Url, token).Rows.Cast(Of DataRow), Function(r) r("name").ToString() = "Khoa Công nghệ thông tin")
        ' core_course_create_courses, called with a name and parent 1, returns the new category's
        ' row, and core_course_create_categories below returns a course row inside it.
        Dim category = mCourses.core_course_create_courses(Server.Url, token, "Khoa KT & QT", 1)
        Dim categoryId = CInt(category.Rows(0)("id"))
        Assert.Equal("Khoa KT & QT", category.Rows(0)("name"))
        Dim start = New DateTime(2025, 9, 1)
        ' Names holding & and quotes check that course text passes through the form intact.
        Dim ids = {"KT1", "KT2"}.Select(Function(s) CInt(mCourses.core_course_create_categories(Server.Url, token, s, "Kinh tế & 'QT' " & s, categoryId, start, start.AddMonths(4)).Rows(0)("id"))).ToArray()
        ' 1756684800 seconds after 1970 is 1 September 2025 at 00:00 UTC, the start date passed
        ' in.
        Assert.Equal(1756684800L, Rows("courses").Single(Function(c) c.Value(Of Integer)("id") = ids(0)).Value(Of Long)("startdate"))
        Dim listed = mCourses.core_course_get_courses_by_field(Server.Url, token, categoryId.ToString())
        ' Courses in the category come back in creation order, with the id under ID.
        Assert.Equal(ids, listed.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray())
        Assert.Equal("Kinh tế & 'QT' KT2", listed.Rows(1)("fullname"))
        ' Deleting returns an empty warnings list and leaves one course, and deleting the same id
        ' again returns unknowncourseidnumber.
        Assert.Equal("{""warnings"":[]}", mCourses.core_course_delete_courses(Server.Url, token, ids(0)))
        Assert.Equal(1, mCourses.core_course_get_courses_by_field(Server.Url, token, categoryId.ToString()).Rows.Count)
        Assert.Contains("unknowncourseidnumber", mCourses.core_course_delete_courses(Server.Url, token, ids(0)))
        Assert.Null(mCourses.core_course_get_categories(Server.Url, "badtoken"))
    End Sub

    <Fact>
    Public Sub UsersAreEnrolledAndUnenrolled()
        Dim token = MoodleToken()
        ' A fresh course, with start and end both today, keeps these enrolments apart from other
        ' tests' data.
        Dim courseId = CInt(mCourses.core_course_create_categories(Server.Url, token, "ENR", "Enrol", 1, Date.Today, Date.Today).Rows(0)("id"))
        Dim enrolled = Function() Rows("enrolments").Any(Function(e) e.Value(Of Integer)("userid") = 5 AndAlso e.Value(Of Integer)("courseid") = courseId)
        ' The second number is the user, as the 999 case below shows. Success returns JSON null
        ' and adds or removes the stored enrolment.
        Assert.Equal("null", mCourses.enrol_manual_enrol_users(Server.Url, token, 5, 5, courseId))
        Assert.True(enrolled())
        Assert.Equal("null", mCourses.enrol_manual_unenrol_users(Server.Url, token, 5, 5, courseId))
        Assert.False(enrolled())
        Assert.Contains("table user.", mCourses.enrol_manual_enrol_users(Server.Url, token, 5, 999, courseId))
    End Sub

    <Fact>
    Public Sub GradeReportFillsTheStudentTable()
        Dim token = MoodleToken()
        Dim students As New DataTable
        students.Columns.Add("ID", GetType(Integer))
        students.Columns.Add("Ho_ten")
        students.Rows.Add(4, "Trần Thị Bình")
        students.Rows.Add(3, "Nguyễn Văn An")
        students.Rows.Add(5, "Niê H'Hen")
        Dim items As List(Of Gradeitems) = Nothing
        ' Students are listed in ID order 4, 3, 5, and the checks expect rows in that order with a
        ' column per grade item (DiemTP11, DiemTP12) plus TongDiem. items is filled with the three
        ' grade items.
        Dim dt = New MoodleIntegrationReport().gradereport_user_get_grade_items(Server.Url, token, "2", students, items)
        Assert.Equal({6.0, 9.5, 15.5}, {dt.Rows(0)("DiemTP11"), dt.Rows(0)("DiemTP12"), dt.Rows(0)("TongDiem")})
        Assert.Equal({7.5, 8.0, 15.5}, {dt.Rows(1)("DiemTP11"), dt.Rows(1)("DiemTP12"), dt.Rows(1)("TongDiem")})
        ' User 5 has no second grade, so DiemTP12 stays DBNull and TongDiem is just the 5.0.
        Assert.Equal({5.0, DBNull.Value, 5.0}, {dt.Rows(2)("DiemTP11"), dt.Rows(2)("DiemTP12"), dt.Rows(2)("TongDiem")})
        Assert.Equal({"Giữa kỳ", "Cuối kỳ", Nothing}, items.Select(Function(i) i.itemname).ToArray())
        Assert.Equal("", dt.DefaultView.RowFilter)
        ' A bad token makes the report return Nothing.
        Assert.Null(New MoodleIntegrationReport().gradereport_user_get_grade_items(Server.Url, "badtoken", "2", students, items))

        Dim noId As New DataTable
        noId.Columns.Add("Ma_sv")
        ' A table without an ID column comes back with only its own single column.
        Assert.Equal(1, New MoodleIntegrationReport().gradereport_user_get_grade_items(Server.Url, token, "2", noId, items).Columns.Count)
    End Sub
End Class
