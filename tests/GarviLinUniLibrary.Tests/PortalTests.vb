Imports GarviLin.UniLibrary.Entity
Imports Newtonsoft.Json.Linq

Public Class PortalTests
    ''' <summary>
    ''' xUnit builds a new test class instance for each fact, so every test gets its own
    ''' PushNotification and no client state carries over between tests.
    ''' </summary>
    Private ReadOnly mPush As New PushNotification

    ''' <summary>
    ''' Polls every 50 ms until the named list holds at least count items or 10 seconds pass, then
    ''' returns it either way, so a late post fails the caller's assertion instead of hanging. Count
    ''' is re-read on the one list fetched at the start, so this relies on the server adding to that
    ''' same list.
    ''' </summary>
    Private Shared Function Received(ByVal name As String, ByVal count As Integer) As JArray
        Dim list = Server.Portal.Received(name)
        Dim waited = Stopwatch.StartNew()
        While list.Count < count AndAlso waited.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(50)
        End While
        Return list
    End Function

    <Fact>
    Public Sub UnitNameIsLookedUp()
        ' Reading Server starts the shared server on first use, before any call below goes to it.
        Assert.NotNull(Server)
        Assert.Equal("Trường Đại học A", mPush.CheckMaDonViSuDung("DHA"))
        ' An unknown unit code gives an empty string, not Nothing.
        Assert.Equal("", mPush.CheckMaDonViSuDung("XYZ"))
    End Sub

    <Fact>
    Public Sub PaymentsConfirmByTheirChannel()
        Assert.NotNull(Server)
        ' The channel code matters as well as the invoice: HD001 passes the VietelPay check under
        ' VTP but fails the GOV check under VTP, and an unknown invoice gives False rather than an
        ' error.
        Assert.True(mPush.CheckConfirmVietelPay("VTP", "DHA", "HD001"))
        Assert.False(mPush.CheckConfirmVietelPay("VTP", "DHA", "HD002"))
        Assert.False(mPush.CheckConfirmVietelPay("VTP", "DHA", "HD999"))
        Assert.True(mPush.CheckConfirmGOV("VCB", "DHA", "HD003"))
        Assert.False(mPush.CheckConfirmGOV("VTP", "DHA", "HD001"))
    End Sub

    <Fact>
    Public Sub BankInquiryGivesTheAccountsRowsWithinTheDates()
        Assert.NotNull(Server)
        ' code and message start empty and are filled in by the call; the assertions read them
        ' back.
        Dim code = "", message = ""
        Dim dt = mPush.inquiryToVietinBank("CTG", "DHA", "RQ1", "118000012345", "03/09/2024", "10/09/2024", code, message)
        Assert.Equal({"1", "Success"}, {code, message})
        Assert.Equal({"order", "transactionDate", "transactionContent", "credit", "channel"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        ' The three credits in range come back in this row order.
        Assert.Equal({"5000000", "5200000", "4800000"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("credit").ToString()).ToArray())
        Assert.Equal({"1", "MB"}, {dt.Rows(0)("order"), dt.Rows(1)("channel")})

        ' An unknown account gives status 2 and a table with no columns and no rows, not an
        ' exception.
        dt = mPush.inquiryToVietinBank("CTG", "DHA", "RQ2", "999", "03/09/2024", "10/09/2024", code, message)
        Assert.Equal({"2", "Account not found"}, {code, message})
        Assert.Equal({0, 0}, {dt.Columns.Count, dt.Rows.Count})
    End Sub

    <Fact>
    Public Sub LogNotificationsAndMessagesArriveAsSent()
        Assert.True(mPush.postDataSendLogNguoidung(New LogNguoiDung))
        ' The log post takes no URL argument; the recorded payload carries a code_security field.
        Assert.Equal("YOUR_SECURITY_CODE", Received("LogNguoiDung", 1).Last.Value(Of String)("code_security"))

        Dim token = mPush.getToken(Server.Url)
        Assert.Matches("^[0-9a-f]{32}$", token)
        ' Both notifications go in one call, and they must be received in list order.
        Dim notifications = {"SV01", "SV02"}.Select(Function(s) New NotificationModel With {.Ma_truong = "DHA", .Ma_sv = s, .Tieu_de = "Học phí", .Noi_dung = "Nộp học phí " & s}).ToList()
        Assert.True(mPush.postDataSendNotification(Server.Url, notifications))
        Assert.Equal({"Nộp học phí SV01", "Nộp học phí SV02"}, Received("Notifications", 2).Select(Function(n) n.Value(Of String)("Noi_dung")).ToArray())
        Dim messages = {1, 2}.Select(Function(i) New Message With {.ID = i, .Title = "Lịch thi", .Content = "Phòng " & i, .ToUser = "sv0" & i}).ToList()
        Assert.True(mPush.postDataSendTinNhan(Server.Url, messages))
        Assert.Equal({"Phòng 1", "Phòng 2"}, Received("Messages", 2).Select(Function(n) n.Value(Of String)("Content")).ToArray())

        ' SendNotification returns the raw reply text; the server echoes the keys it received
        ' under "received", in the dictionary's insertion order.
        Dim reply = JObject.Parse(mPush.SendNotification(Server.Url & "/Notify", New Dictionary(Of String, Object) From {{"title", "Lịch thi"}, {"to", "SV01"}}))
        Assert.Equal({"title", "to"}, reply("received").Values(Of String)().ToArray())
        Assert.Equal("Lịch thi", Received("Notify", 1).Last.Value(Of String)("title"))
    End Sub

    <Fact>
    Public Sub ReportShareSignsInAndLoadsReports()
        Assert.NotNull(Server)
        Dim reports As New ReportShare
        Assert.Equal("Trường Đại học B", reports.TenDonViSuDung_Load("DHB"))
        ' The BC_ prefix selects the report names, and STT numbers them from 1 in the returned
        ' order.
        Dim list = reports.BaoCao_Load_List("BC_")
        Assert.Equal({"BC_HocPhi", "BC_DiemDanh"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("ReportName").ToString()).ToArray())
        Assert.Equal({"1", "2"}, list.Rows.Cast(Of DataRow).Select(Function(r) r("STT").ToString()).ToArray())
        Dim rows = reports.BaoCao_Load("BC_HocPhi", "DHA")
        Assert.Equal({"Ma_sv", "Ho_ten", "So_tien"}, rows.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal("Trần Thị Bình", rows.Rows(1)("Ho_ten"))
    End Sub
End Class
