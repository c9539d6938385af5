Imports System.Net
Imports System.Net.Mail
Imports System.Web
Imports GarviLin.Client
Imports GarviLin.Machine
Imports Newtonsoft.Json
Imports System.IO
Imports System.Text
Imports GarviLin.UniLibrary.Entity
Imports System.Security.Cryptography

''' <summary>
''' Carries the client's outgoing calls to a web portal, a notification service and an SMTP server.
''' The payment-check and inquiry methods each send one OrderInfo with a fixed security code to a
''' path under mPortal_url, as a one-element JSON array. They map the JSON reply to a string, flag
''' or DataTable, and turn any exception into an empty or false result. The push and message senders
''' first fetch a bearer token from getToken, then start the upload without waiting for it.
''' SendEmail uses the constructor's mail settings only when all four are non-empty, and
''' SendNotification signs its request with GetHash over a key plus the current Unix time.
''' </summary>
Public Class PushNotification
    ''' <summary>
    ''' These four mail settings stay empty unless the four-argument constructor sets them, and
    ''' SendEmail checks them on every send.
    ''' </summary>
    Private mMail_server_host As String = ""
    Private mMail_server_port As String = ""
    Private mMail_server_username As String = ""
    Private mMail_server_password As String = ""
    ' The portal's base address: the PortalUrl appSettings key, else the suite's own portal.
    Private Shared mPortal_url As String = If(System.Configuration.ConfigurationManager.AppSettings("PortalUrl"), "https://portal.example")

    ''' <summary>
    ''' Leaves all four mail settings empty, so SendEmail always falls back to its fixed server and
    ''' account.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal Mail_server_host As String, ByVal Mail_server_port As String, ByVal Mail_server_username As String, ByVal Mail_server_password As String)
        mMail_server_host = Mail_server_host
        mMail_server_port = Mail_server_port
        mMail_server_username = Mail_server_username
        mMail_server_password = Mail_server_password
    End Sub

    ''' <summary>
    ''' Returns Response_Description only when the portal's reply has Response_Code "00". Any other
    ''' code gives "", and so does any failure: network, JSON parsing, or a "null" body, which makes
    ''' obj Nothing so that reading Response_Code throws inside the Try.
    ''' </summary>
    Public Function CheckMaDonViSuDung(ByVal UniCode As String) As String

        Dim order As New OrderInfo
        order.OrderId = 0
        order.BankCode = ""
        order.UniCode = UniCode
        Dim mScode = "YOUR_SECURITY_CODE"
        order.SecurityCode = mScode

        Dim webClient As New WebClient
        Dim byRemoteInfo As Byte()
        Dim uri As New Uri(mPortal_url & "/PaymentFees/CheckMaDonViSuDung")

        Try
            Dim byData As Byte()
            Dim nameValueData As Object

            webClient.Headers("content-type") = "application/json"
            ' The portal gets a JSON array holding the single order, not a bare object;
            ' nameValueData is declared Object, so Add is a late-bound call.
            nameValueData = New List(Of OrderInfo)()
            nameValueData.Add(order)

            byData = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(nameValueData, Formatting.Indented))

            ' UploadData blocks until the whole reply arrives, and any failure from the server
            ' lands in the Catch below.
            byRemoteInfo = webClient.UploadData(uri, "post", byData)

            Dim sRemoteInfo = System.Text.Encoding.UTF8.GetString(byRemoteInfo)
            Dim obj As PayResult = JsonConvert.DeserializeObject(Of PayResult)(sRemoteInfo)
            ' Only the exact string "00" counts as success; a missing code compares as Nothing and
            ' falls to the "" branch.
            If obj.Response_Code = "00" Then
                Return obj.Response_Description
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Builds the same request as CheckMaDonViSuDung, but fills in the caller's BankCode and
    ''' OrderId and posts to CheckConfirm. The result is True only for Response_Code "00", and False
    ''' for any other code or any exception.
    ''' </summary>
    Public Function CheckConfirmVietelPay(ByVal BankCode As String, ByVal UniCode As String, ByVal OrderId As String) As Boolean

        Dim order As New OrderInfo
        order.OrderId = OrderId
        order.BankCode = BankCode
        order.UniCode = UniCode
        Dim mScode = "YOUR_SECURITY_CODE"
        order.SecurityCode = mScode

        Dim webClient As New WebClient
        Dim byRemoteInfo As Byte()
        Dim uri As New Uri(mPortal_url & "/PaymentFees/CheckConfirm")

        Try
            Dim byData As Byte()
            Dim nameValueData As Object

            webClient.Headers("content-type") = "application/json"
            nameValueData = New List(Of OrderInfo)()
            nameValueData.Add(order)

            byData = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(nameValueData, Formatting.Indented))

            byRemoteInfo = webClient.UploadData(uri, "post", byData)

            Dim sRemoteInfo = System.Text.Encoding.UTF8.GetString(byRemoteInfo)
            Dim obj As PayResult = JsonConvert.DeserializeObject(Of PayResult)(sRemoteInfo)
            If obj.Response_Code = "00" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Matches CheckConfirmVietelPay in every step except the portal path, which here ends in
    ''' CheckConfirmGOV.
    ''' </summary>
    Public Function CheckConfirmGOV(ByVal BankCode As String, ByVal UniCode As String, ByVal OrderId As String) As Boolean

        Dim order As New OrderInfo
        order.OrderId = OrderId
        order.BankCode = BankCode
        order.UniCode = UniCode
        Dim mScode = "YOUR_SECURITY_CODE"
        order.SecurityCode = mScode

        Dim webClient As New WebClient
        Dim byRemoteInfo As Byte()
        Dim uri As New Uri(mPortal_url & "/PaymentFees/CheckConfirmGOV")

        Try
            Dim byData As Byte()
            Dim nameValueData As Object

            webClient.Headers("content-type") = "application/json"
            nameValueData = New List(Of OrderInfo)()
            nameValueData.Add(order)

            byData = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(nameValueData, Formatting.Indented))

            byRemoteInfo = webClient.UploadData(uri, "post", byData)

            Dim sRemoteInfo = System.Text.Encoding.UTF8.GetString(byRemoteInfo)
            Dim obj As PayResult = JsonConvert.DeserializeObject(Of PayResult)(sRemoteInfo)
            If obj.Response_Code = "00" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the reply's transactions as a DataTable and reports the reply's status through the
    ''' two ByRef arguments. When the status code is not "1", the table comes back with no columns
    ''' at all. On an exception, status_code is set to "" and status_message to the exception text,
    ''' so callers should check status_code before reading any column.
    ''' </summary>
    Public Function inquiryToVietinBank(ByVal BankCode As String, ByVal UniCode As String, ByVal OrderId As String, ByVal Account As String, ByVal fromDate As String, ByVal toDate As String, ByRef status_code As String, ByRef status_message As String) As DataTable
        Dim order As New OrderInfo
        ' requestId and OrderId both carry the caller's OrderId value.
        order.requestId = OrderId
        order.OrderId = OrderId
        order.BankCode = BankCode
        order.UniCode = UniCode
        order.Account = Account
        order.fromDate = fromDate
        order.toDate = toDate
        ' Together these bounds cover every hour of each day in the range; they go out as plain
        ' strings, so "24:00:00" reaches the portal unchanged.
        order.fromTime = "00:00:00"
        order.toTime = "24:00:00"
        Dim mScode = "YOUR_SECURITY_CODE"
        order.SecurityCode = mScode

        Dim webClient As New WebClient
        Dim byRemoteInfo As Byte()
        Dim mDt As New DataTable
        Dim uri As New Uri(mPortal_url & "/PaymentFees/inquiryToVietinBank")

        Try
            Dim byData As Byte()
            Dim nameValueData As Object

            webClient.Headers("content-type") = "application/json"
            nameValueData = New List(Of OrderInfo)()
            nameValueData.Add(order)

            byData = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(nameValueData, Formatting.Indented))

            byRemoteInfo = webClient.UploadData(uri, "post", byData)

            Dim sRemoteInfo = System.Text.Encoding.UTF8.GetString(byRemoteInfo)
            Dim obj As inquiryOutput = JsonConvert.DeserializeObject(Of inquiryOutput)(sRemoteInfo)
            ' If the reply has no status object, this line throws and the Catch overwrites
            ' status_code with "".
            status_code = obj.status.code
            status_message = obj.status.message
            If obj.status.code = "1" Then
                ' These columns are added without a type, so each one holds String values.
                mDt.Columns.Add("order")
                mDt.Columns.Add("transactionDate")
                mDt.Columns.Add("transactionContent")
                mDt.Columns.Add("credit")
                mDt.Columns.Add("channel")

                ' With zero transactions the loop body never runs and the caller gets the five
                ' columns with no rows. If transactions is Nothing, reading Count throws, and the
                ' Catch returns the table with columns already added.
                For i As Integer = 0 To obj.transactions.Count - 1
                    Dim mNewRow As DataRow
                    mNewRow = mDt.NewRow
                    mNewRow.Item("order") = obj.transactions(i).order
                    mNewRow.Item("transactionDate") = obj.transactions(i).transactionDate
                    mNewRow.Item("transactionContent") = obj.transactions(i).transactionContent
                    mNewRow.Item("credit") = obj.transactions(i).credit
                    mNewRow.Item("channel") = obj.transactions(i).channel
                    mDt.Rows.Add(mNewRow)
                Next
                ' AcceptChanges marks every added row as Unchanged, so the returned table reports
                ' no pending changes.
                mDt.AcceptChanges()
                Return mDt
            Else
                Return mDt
            End If
        Catch ex As Exception
            status_code = ""
            status_message = ex.Message
            Return mDt
        End Try
    End Function

    ''' <summary>
    ''' Joins the full name, user name and password into an HTML body that uses &lt;br&gt; tags for
    ''' line breaks. The Boolean returned by SendEmail is dropped, so the caller never learns
    ''' whether the mail was sent.
    ''' </summary>
    Public Sub SendEmailToUser(ByVal Fullname As String, ByVal Email As String, ByVal UserName As String, ByVal PassWord As String)
        Dim Body As String
        Dim Subject As String = "Cấp tài khoản sử dụng phần mềm Quản lý đào tạo UniSoft"

        Body = "Chào A/C " + Fullname + " <br>"
        Body += "Tài khoản sử dụng phần mềm là Tên đăng nhập: " + UserName + " Mật khẩu: " + PassWord + " <br>"
        Body += "Anh/Chị hãy đăng nhập vào phần mềm và tiến hành đổi mật khẩu mới. <br>"
        Body += "Xin Trân trọng cảm ơn !"
        SendEmail("admin@mail.example", Email, Subject, Body)
    End Sub


    ''' <summary>
    ''' Returns True as soon as the upload has started, not once the server accepts it.
    ''' UploadDataAsync returns at once and reports transfer errors through its completion event,
    ''' which has no handler here. The Uri is built before the Try, so a malformed url throws to the
    ''' caller.
    ''' </summary>
    Public Function postDataSendNotification(ByVal url As String, ByVal dictData As List(Of NotificationModel)) As Boolean
        Dim webClient As WebClient = New WebClient
        Dim byData As Byte()
        Dim uri As New Uri(url & "/Push/SendNotification")
        Dim token = ""
        ' getToken catches its own errors and then returns Nothing, which leaves the header as
        ' just "Bearer ".
        token = getToken(url)
        Try
            webClient.Headers("content-type") = "application/json"
            webClient.Headers("authorization") = "Bearer " & token
            byData = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(dictData, Formatting.Indented))
            webClient.UploadDataAsync(uri, "post", byData)
            Return True
        Catch ex As Exception
            ' Only errors raised while the upload is being set up reach this Catch, which shows
            ' them in a message box and then returns False.
            MsgBox(ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sets code_security on the caller's own log object and posts it, without any token, as a
    ''' one-element array to the portal's account log path. True means only that the asynchronous
    ''' upload began.
    ''' </summary>
    Public Function postDataSendLogNguoidung(ByVal log As LogNguoiDung) As Boolean
        Dim webClient As WebClient = New WebClient
        Dim byData As Byte()
        Dim uri As New Uri(mPortal_url & "/Account/LogNguoiDung")
        Try
            webClient.Headers("content-type") = "application/json"
            log.code_security = "YOUR_SECURITY_CODE"
            Dim nameValueData As Object
            nameValueData = New List(Of LogNguoiDung)()
            nameValueData.Add(log)
            byData = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(nameValueData, Formatting.Indented))
            webClient.UploadDataAsync(uri, "post", byData)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Works exactly like postDataSendNotification, but posts a list of Message to the
    ''' TinNhan/SendMany path.
    ''' </summary>
    Public Function postDataSendTinNhan(ByVal url As String, ByVal dictData As List(Of Message)) As Boolean
        Dim webClient As WebClient = New WebClient
        Dim byData As Byte()
        Dim uri As New Uri(url & "/TinNhan/SendMany")
        Dim token = ""
        token = getToken(url)
        Try
            webClient.Headers("content-type") = "application/json"
            webClient.Headers("authorization") = "Bearer " & token
            byData = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(dictData, Formatting.Indented))
            webClient.UploadDataAsync(uri, "post", byData)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Posts a fixed user name and password as a JSON object and returns the whole response body,
    ''' unparsed. Whatever text the server sends, quotes included, therefore becomes the bearer
    ''' value. On any error it shows a message box and returns Nothing.
    ''' </summary>
    Public Function getToken(ByVal url As String) As String
        Dim webClient As WebClient = New WebClient
        Dim dictData As New Dictionary(Of String, Object)
        Dim byData As Byte()
        Dim byRemoteInfo As Byte()
        dictData.Add("UserName", "YOUR_API_USER")
        dictData.Add("UserPassword", "YOUR_API_PASSWORD")
        Try
            webClient.Headers("content-type") = "application/json"
            byData = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(dictData, Formatting.Indented))
            byRemoteInfo = webClient.UploadData(url & "/Account/LoginToken", "post", byData)
            Dim sRemoteInfo = System.Text.Encoding.UTF8.GetString(byRemoteInfo)
            Return sRemoteInfo
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Posts dulieu as JSON to url exactly as given, with no path appended, and returns the raw
    ''' response text. Nothing here is wrapped in a Try, so network failures and the WebException
    ''' that GetResponse raises for error status codes all reach the caller.
    ''' </summary>
    Public Function SendNotification(ByVal url As String, ByVal dulieu As Dictionary(Of String, Object)) As String
        Dim uri As New Uri(url)
        Dim str_key_unisoft As String = "XXX" ' KEY MẶC ĐỊNH LÀ "XXX"
        ' T counts seconds since 1970-01-01 UTC; CLng rounds to the nearest whole second instead
        ' of cutting the fraction, so 100.6 seconds becomes 101.
        Dim T As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds)

        ' The hashed text is the key followed directly by T's decimal digits; with T = 1000, the
        ' key has "1000" appended before hashing.
        Dim signature = GetHash(str_key_unisoft & T.ToString())
        Dim request = DirectCast(WebRequest.Create(uri), HttpWebRequest)
        Dim jsonLogin As String
        jsonLogin = JsonConvert.SerializeObject(dulieu, Formatting.Indented)
        ' Create POST data and convert it to a byte array.
        Dim postData As Byte() = Encoding.UTF8.GetBytes(jsonLogin)
        ' Set the Method property of the request to POST.
        request.Method = "POST"
        ' Set the ContentType property of the WebRequest.
        request.ContentType = "application/json"
        ' The signature and its timestamp go in headers, for the server to check the sender.
        request.Headers("signature") = signature
        ' This header sends the same T.ToString() text that was hashed, so the header and the
        ' signed timestamp always agree.
        request.Headers("timestamp") = T.ToString()
        ' Set the ContentLength property of the WebRequest.
        request.ContentLength = postData.Length
        ' Get the request stream.
        Dim dataStream = request.GetRequestStream()
        ' Write the data to the request stream.
        dataStream.Write(postData, 0, postData.Length)
        ' Close the Stream object.
        dataStream.Close()
        ' Get the response.
        Dim response = request.GetResponse()

        ' Get the stream containing content returned by the server.
        dataStream = response.GetResponseStream()
        ' Open the stream using a StreamReader for easy access.
        Dim reader = New StreamReader(dataStream)
        ' Read the content.
        Dim responseFromServer = reader.ReadToEnd()

        ' Clean up the streams.
        reader.Close()
        dataStream.Close()
        response.Close()

        Return responseFromServer
    End Function

    ''' <summary>
    ''' Accepts several recipients separated by commas or semicolons and returns False only if
    ''' sending fails. Address format errors happen before the Try, so they throw to the caller.
    ''' </summary>
    Public Function SendEmail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String) As Boolean
        ' Tạo đối tượng mail message
        Dim strSendTo() As String
        Dim index As Integer
        Dim message As New MailMessage
        message.From = New MailAddress(FromAddress)
        ' Commas become semicolons so that one Split handles both separators; for example "A, ;B"
        ' splits into three parts, and the blank middle part is skipped below.
        ToAddress = ToAddress.Replace(",", ";")
        strSendTo = ToAddress.Split(";"c)
        For index = 0 To strSendTo.Length - 1
            If strSendTo(index).Trim <> "" Then
                ' A malformed address makes MailAddress throw a FormatException here, outside the
                ' Try.
                message.To.Add(New MailAddress(strSendTo(index).Trim))
            End If
        Next

        message.Priority = MailPriority.High
        message.IsBodyHtml = True

        message.Subject = Subject
        message.Body = Body
        ' Tạo đối tượng sent mail
        Dim smtp As New SmtpClient
        ' SSL is switched on for both the configured server and the fallback server.
        smtp.EnableSsl = True
        ' All four settings must be non-empty; if even one is empty, all four are ignored and the
        ' fixed fallback server on port 587 is used.
        If mMail_server_host <> "" And mMail_server_port <> "" And mMail_server_username <> "" And mMail_server_password <> "" Then
            smtp.Host = mMail_server_host
            ' CInt throws on a non-numeric port here, before the Try, and it rounds a fractional
            ' one, so "25.5" becomes port 26.
            smtp.Port = CInt(mMail_server_port)
            smtp.Credentials = New NetworkCredential(mMail_server_username, mMail_server_password)
        Else
            smtp.Host = "smtp.gmail.com"
            smtp.Port = 587
            smtp.Credentials = New NetworkCredential("admin@mail.example", "YOUR_SMTP_PASSWORD")
        End If
        ' Every failure in Send returns False, and the Finally disposes the message and the client
        ' on both the success and failure paths.
        Try
            ' Dùng mail server để gửi mail
            smtp.Send(message)
            Return True
        Catch exp As SmtpException
            ' Gửi mail bị lỗi
            Return False
        Catch exp As Exception
            ' Gửi mail bị lỗi
            Return False
        Finally
            message.Dispose()
            smtp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the MD5 digest of the UTF-8 bytes as 32 uppercase hex characters, two for each of
    ''' the 16 bytes.
    ''' </summary>
    Public Shared Function GetHash(ByVal theInput As String) As String
        Using hash = MD5.Create()

            ' Change the input string into a byte array.
            Dim data = hash.ComputeHash(Encoding.UTF8.GetBytes(theInput))

            ' Create a new Stringbuilder to collect the bytes.
            Dim sBuilder As New StringBuilder()

            ' Loop through each byte of the data and format
            ' each one as a hexadecimal string.
            For i = 0 To data.Length - 1
                ' "X2" pads each byte to two digits, so the byte 10 becomes "0A" rather than "A",
                ' which keeps the output at a fixed length.
                sBuilder.Append(data(i).ToString("X2"))
            Next

            ' Return the hexadecimal string.
            Return sBuilder.ToString()
        End Using
    End Function
End Class
''' <summary>
''' Holds the portal's payment-check reply; Newtonsoft matches JSON names to these properties
''' case-insensitively by default.
''' </summary>
Public Class PayResult
    Public Property Response_Code As String
    Public Property Response_Description As String
    Public Property Redirect_Url As String
End Class
''' <summary>
''' Request body for the portal calls; Newtonsoft writes every property, so any property left unset
''' goes out as null, such as Account in the CheckConfirm requests.
''' </summary>
Public Class OrderInfo
    Public Property OrderId As String
    Public Property requestId As String
    Public Property BankCode As String
    Public Property UniCode As String
    Public Property SecurityCode As String
    Public Property Account As String
    Public Property fromDate As String
    Public Property toDate As String
    Public Property fromTime As String
    Public Property toTime As String
End Class
''' <summary>
''' One notification entry sent by postDataSendNotification; every backing field starts as "", so an
''' unset property is serialized as an empty string rather than null.
''' </summary>
Public Class NotificationModel
    Private mMa_truong As String = ""
    Private mID_sv As String = ""
    Private mMa_sv As String = ""
    Private mTieu_de As String = ""
    Private mNoi_dung As String = ""
    Public Property Ma_truong() As String
        Get
            Return mMa_truong
        End Get
        Set(ByVal Value As String)
            mMa_truong = Value
        End Set
    End Property
    Public Property ID_sv() As String
        Get
            Return mID_sv
        End Get
        Set(ByVal Value As String)
            mID_sv = Value
        End Set
    End Property
    Public Property Ma_sv() As String
        Get
            Return mMa_sv
        End Get
        Set(ByVal Value As String)
            mMa_sv = Value
        End Set
    End Property
    Public Property Tieu_de() As String
        Get
            Return mTieu_de
        End Get
        Set(ByVal Value As String)
            mTieu_de = Value
        End Set
    End Property
    Public Property Noi_dung() As String
        Get
            Return mNoi_dung
        End Get
        Set(ByVal Value As String)
            mNoi_dung = Value
        End Set
    End Property
End Class
