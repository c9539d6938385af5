' Part of the stand-in servers: the suite's own web API, which can't be had here. It serves the
' payment portal (/PaymentFees/...), sign-in (/Account/LoginToken), the user log, notifications and
' messages, and report sharing (/ReportShare/...). Accounts, units, payment orders, bank
' transactions and shared reports start from portal.json; what is posted is kept in memory.
Public Class PortalSite
    Public ReadOnly Property State As JObject
    ''' <summary>What was posted to the user log, notifications, messages and the notify address.</summary>
    Public ReadOnly Property Received As New Dictionary(Of String, JArray) From {{"LogNguoiDung", New JArray}, {"Notifications", New JArray}, {"Messages", New JArray}, {"Notify", New JArray}}
    Private ReadOnly mTokens As New List(Of String)

    Public Sub New(ByVal dataFile As String)
        State = JObject.Parse(IO.File.ReadAllText(dataFile))
    End Sub

    ''' <summary>The reply's status code and text, or Nothing when the path isn't the portal's.</summary>
    Public Function Handle(ByVal path As String, ByVal headers As Specialized.NameValueCollection, ByVal body As String, ByRef status As Integer) As String
        If path = "/Account/LoginToken" Then
            Dim login = JObject.Parse(body)
            If Not State("accounts").Any(Function(a) a("UserName").Equals(login("UserName")) AndAlso a("UserPassword").Equals(login("UserPassword"))) Then
                status = 401
                Return "Invalid user name or password"
            End If
            mTokens.Add(Guid.NewGuid().ToString("N"))
            Return mTokens.Last
        End If
        Select Case path
            Case "/PaymentFees/CheckMaDonViSuDung", "/PaymentFees/CheckConfirm", "/PaymentFees/CheckConfirmGOV", "/PaymentFees/inquiryToVietinBank", "/Account/LogNguoiDung"
                Dim posted = JArray.Parse(body)
                If Not posted.All(Function(o) o.Value(Of String)(If(path = "/Account/LogNguoiDung", "code_security", "SecurityCode")) = State.Value(Of String)("securityCode")) Then
                    status = 403
                    Return "Wrong security code"
                End If
                If path = "/Account/LogNguoiDung" Then Return Keep("LogNguoiDung", posted)
                Dim order = posted.Single()
                Select Case path
                    Case "/PaymentFees/CheckMaDonViSuDung" : Return UnitName(order.Value(Of String)("UniCode"))
                    Case "/PaymentFees/CheckConfirm" : Return Confirm(order, "ViettelPay")
                    Case "/PaymentFees/CheckConfirmGOV" : Return Confirm(order, "GOV")
                    Case Else : Return Inquiry(order)
                End Select
            Case "/Notify"
                ' A JSON body signed with the MD5 hex of the shared key and the timestamp header.
                Dim signed = MD5Hex(State.Value(Of String)("notifyKey") & headers("timestamp"))
                If Not (headers("Content-Type") & "").StartsWith("application/json") OrElse headers("signature") <> signed Then
                    status = 401
                    Return "Unsigned or not JSON"
                End If
                Keep("Notify", New JArray(JObject.Parse(body)))
                Return New JObject From {{"success", True}, {"received", New JArray(JObject.Parse(body).Properties().Select(Function(pr) pr.Name))}}.ToString(Formatting.None)
        End Select
        If Not path.StartsWith("/Push/") AndAlso Not path.StartsWith("/TinNhan/") AndAlso Not path.StartsWith("/ReportShare/") Then Return Nothing
        If Not mTokens.Contains((headers("Authorization") & "").Replace("Bearer ", "")) Then
            status = 401
            Return "Unauthorized"
        End If
        Select Case path
            Case "/Push/SendNotification" : Return Keep("Notifications", JArray.Parse(body))
            Case "/TinNhan/SendMany" : Return Keep("Messages", JArray.Parse(body))
            Case "/ReportShare/TenDonViSuDung_Load"
                Dim unit = Units().FirstOrDefault(Function(u) u("Code").Equals(JObject.Parse(body)("Code")))
                Return JsonConvert.SerializeObject(If(unit Is Nothing, "", unit.Value(Of String)("Name")))
            Case "/ReportShare/BaoCao_Load_List"
                Dim name = JObject.Parse(body).Value(Of String)("ReportName")
                Dim list = Reports().Where(Function(r) r.Value(Of String)("Chia_se") = "1" AndAlso r.Value(Of String)("ReportName").Contains(name)).Select(
                    Function(r) New JObject From {{"Code", r("Code")}, {"Name", r("Name")}, {"ReportName", r("ReportName")}, {"ReportNote", r("ReportNote")}, {"Chia_se", r("Chia_se")}})
                Return JsonConvert.SerializeObject(New JArray(list).ToString())
            Case "/ReportShare/BaoCao_Load"
                Dim model = JObject.Parse(body)
                Dim report = Reports().FirstOrDefault(Function(r) r("ReportName").Equals(model("ReportName")) AndAlso r("Code").Equals(model("Code")))
                Return JsonConvert.SerializeObject(If(report Is Nothing, New JArray, report("Rows")).ToString())
        End Select
        status = 404
        Return "Not found"
    End Function

    Private Function Keep(ByVal name As String, ByVal posted As JArray) As String
        For Each item In posted
            Received(name).Add(item)
        Next
        Return "true"
    End Function

    Private Shared Function MD5Hex(ByVal value As String) As String
        Using hash = Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(hash.ComputeHash(Text.Encoding.UTF8.GetBytes(value))).Replace("-", "")
        End Using
    End Function

    Private Function Units() As IEnumerable(Of JObject)
        Return State("units").Cast(Of JObject)()
    End Function

    Private Function Reports() As IEnumerable(Of JObject)
        Return State("reports").Cast(Of JObject)()
    End Function

    Private Function UnitName(ByVal code As String) As String
        Dim unit = Units().FirstOrDefault(Function(u) u.Value(Of String)("Code") = code)
        Return PayResult(unit IsNot Nothing, If(unit Is Nothing, "Unknown unit " & code, unit.Value(Of String)("Name")))
    End Function

    ''' <summary>"00" when the unit's order at that bank exists and was paid through the channel.</summary>
    Private Function Confirm(ByVal order As JToken, ByVal channel As String) As String
        Dim found = State("orders").FirstOrDefault(Function(o) o("UniCode").Equals(order("UniCode")) AndAlso o("BankCode").Equals(order("BankCode")) AndAlso o("OrderId").Equals(order("OrderId")))
        If found Is Nothing Then Return PayResult(False, "Unknown order")
        Dim paid = found.Value(Of Boolean)("Paid") AndAlso found.Value(Of String)("Channel") = channel
        Return PayResult(paid, If(paid, "Paid by " & channel, "Not paid by " & channel))
    End Function

    Private Shared Function PayResult(ByVal ok As Boolean, ByVal description As String) As String
        Return New JObject From {{"Response_Code", If(ok, "00", "01")}, {"Response_Description", description}, {"Redirect_Url", Nothing}}.ToString(Formatting.None)
    End Function

    ''' <summary>The account's transactions dated fromDate to toDate (dd/MM/yyyy, both included).</summary>
    Private Function Inquiry(ByVal order As JToken) As String
        Dim reply As New JObject From {{"requestId", order("requestId")}, {"account", order("Account")}, {"fromDate", order("fromDate")}, {"toDate", order("toDate")}}
        Dim account = State("bankAccounts").FirstOrDefault(Function(a) a("Account").Equals(order("Account")))
        If account Is Nothing Then
            reply("status") = New JObject From {{"code", "2"}, {"message", "Account not found"}}
            Return reply.ToString(Formatting.None)
        End If
        Dim culture = Globalization.CultureInfo.InvariantCulture
        Dim fromDate = Date.ParseExact(order.Value(Of String)("fromDate"), "dd/MM/yyyy", culture)
        Dim toDate = Date.ParseExact(order.Value(Of String)("toDate"), "dd/MM/yyyy", culture)
        Dim found = account("transactions").Where(
            Function(t)
                Dim day = Date.ParseExact(t.Value(Of String)("transactionDate"), "dd/MM/yyyy HH:mm:ss", culture).Date
                Return day >= fromDate AndAlso day <= toDate
            End Function).ToList()
        reply("status") = New JObject From {{"code", "1"}, {"message", "Success"}}
        reply("companyName") = account("companyName")
        reply("totalCredit") = found.Sum(Function(t) t.Value(Of Decimal)("credit")).ToString(culture)
        reply("numberCreditTransaction") = found.Count.ToString()
        reply("transactions") = New JArray(found.Select(
            Function(t, i)
                Dim row = CType(t.DeepClone(), JObject)
                row("order") = (i + 1).ToString()
                Return row
            End Function))
        Return reply.ToString(Formatting.None)
    End Function
End Class
