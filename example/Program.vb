' A short example of the library doing a caller's part: Moodle, the portal, report sharing and an
' Excel export read back. Usage: mono Example.exe OUTPUT.xlsx (with the stand-ins running).
Module Program
    Sub Main(ByVal args() As String)
        Dim moodle = Configuration.ConfigurationManager.AppSettings("MoodleUrl")
        Dim users As New MoodleIntegrationUser
        ' The token returned here authorizes every Moodle call that follows.
        Dim token = users.getToken(moodle, "wsadmin", "Moodle@2024")
        Console.WriteLine("Moodle token: " & token)
        ' The idnumber comes from the clock. At 14:05:09 it is VD140509 and the username is
        ' viduVD140509. A second run within the same second repeats that username.
        Dim idnumber = "VD" & DateTime.Now.ToString("HHmmss")
        Dim created = users.core_user_create_users(moodle, token, New User With {.username = "vidu" & idnumber, .password = "Vidu@123", .firstname = "Ví", .lastname = "Dụ", .email = idnumber & "@example.org", .idnumber = idnumber})
        Console.WriteLine("Created user " & created.username & " with id " & created.id)
        Dim found = users.core_user_get_users_by_field(moodle, token, idnumber)
        ' Rows(0) needs at least one matching user. An empty result throws here.
        Console.WriteLine("Found by idnumber " & idnumber & ": id " & found.Rows(0)("id").ToString() & ", " & found.Rows(0)("fullname").ToString())

        Console.WriteLine("Unit DHA: " & New PushNotification().CheckMaDonViSuDung("DHA"))
        For Each row As DataRow In New ReportShare().BaoCao_Load_List("").Rows
            Console.WriteLine("Report " & row("STT").ToString() & ": " & row("ReportName").ToString() & " - " & row("ReportNote").ToString())
        Next

        ' With AllowUserToAddRows off, the grid holds only the two rows added below, without the
        ' extra blank new row.
        Dim grid As New DataGridView With {.Name = "dgvSinhVien", .AllowUserToAddRows = False}
        grid.Columns.Add("Ma_sv", "Mã SV")
        grid.Columns.Add("Ho_ten", "Họ tên")
        grid.Rows.Add("SV001", "Nguyễn Văn An")
        grid.Rows.Add("SV002", "Trần Thị Bình")
        Dim excel As New ExportToExcel
        ' The output path is the first command-line argument. Running with no argument throws on
        ' args(0).
        excel.ExportFromDataGridViewToExcel(grid, FileName1:=args(0))
        For Each row As DataRow In excel.GetDataTable(args(0), "dgvSinhVien", 1).Rows
            Console.WriteLine("Excel row: " & String.Join(" | ", row.ItemArray))
        Next
    End Sub
End Module
