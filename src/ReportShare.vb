' Calls a report-sharing HTTP API with JSON POST bodies and returns the results as strings or
' DataTables. Constructing an instance logs in through getToken and stores the reply in the Shared
' token, which every later call sends as the Authorization header, so a ReportShare must be
' constructed before its load methods are used. Each load method serializes a ReportShareModel
' holding only the fields its endpoint needs, posts it, decodes the reply as UTF-8 and unwraps a
' JSON string from it. The two table methods then parse that inner string again as a DataTable. On
' any error the message is shown in a message box and the function returns Nothing.
Imports System.Net
Imports Newtonsoft.Json

Public Class ReportShare
    ''' <summary>
    ''' The base URL comes from the ReportShareUrl appSettings key, and the built-in address is used
    ''' only when the key is absent, since If with two arguments falls back only on Nothing.
    ''' </summary>
    Private Shared URL_API As String = If(System.Configuration.ConfigurationManager.AppSettings("ReportShareUrl"), "https://reports.example")
    ''' <summary>
    ''' This field is Shared, so all instances use one token and each new instance replaces it for
    ''' every other instance.
    ''' </summary>
    Private Shared token As String = ""
    Public Sub New()
        token = getToken(URL_API)
    End Sub
    ''' <summary>
    ''' Posts only Code. The model's other properties are sent as their initial empty strings.
    ''' </summary>
    Public Function TenDonViSuDung_Load(Ma_don_vi_su_dung As String) As String
        Dim client = New WebClient()
        Dim url = New Uri(URL_API & "/ReportShare/TenDonViSuDung_Load")
        Dim model As New ReportShareModel
        Try
            client.Headers("content-type") = "application/json"
            client.Headers.Add("Authorization", token)
            model.Code = Ma_don_vi_su_dung
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(model, Newtonsoft.Json.Formatting.Indented))
            Dim rs As Byte() = client.UploadData(url, "post", bytes)
            Dim returnMessage As String
            client.Encoding = System.Text.Encoding.UTF8
            returnMessage = client.Encoding.GetString(rs)

            ' The response body is itself a JSON string literal, so it is unwrapped to its text. A
            ' body that is not a JSON string throws and ends up in the Catch.
            Dim data = JsonConvert.DeserializeObject(Of String)(returnMessage)
            Return data

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Function BaoCao_Load_List(ReportName As String) As DataTable
        Dim client = New WebClient()
        Dim url = New Uri(URL_API & "/ReportShare/BaoCao_Load_List")
        Dim model As New ReportShareModel
        Try
            client.Headers("content-type") = "application/json"
            client.Headers.Add("Authorization", token)
            model.ReportName = ReportName
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(model, Newtonsoft.Json.Formatting.Indented))
            Dim rs As Byte() = client.UploadData(url, "post", bytes)
            Dim returnMessage As String
            client.Encoding = System.Text.Encoding.UTF8
            returnMessage = client.Encoding.GetString(rs)

            Dim data = JsonConvert.DeserializeObject(Of String)(returnMessage)

            Dim _JsonSerializerSettings As New JsonSerializerSettings()
            _JsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore
            ' The unwrapped text is parsed a second time, this time as an array of rows, into a
            ' DataTable.
            Dim dt = JsonConvert.DeserializeObject(Of DataTable)(data, _JsonSerializerSettings)

            ' Removes rows with duplicate ReportNote text and keeps the first occurrence. The
            ' outer loop walks from the last row down, and each row is deleted if any earlier row
            ' matches it. For example, notes A, B, A become A, B when row 2 matches row 0. Walking
            ' downward means a deletion never shifts rows that have not yet been visited.
            For i = dt.Rows.Count - 1 To 1 Step -1
                For j = i - 1 To 0 Step -1
                    If dt.Rows(i).Item("ReportNote").ToString() = dt.Rows(j).Item("ReportNote").ToString() Then
                        dt.Rows(i).Delete()
                        ' Commits the deletion so that the row leaves Rows before the loops read
                        ' Count and indexes again.
                        dt.AcceptChanges()
                        Exit For
                    End If
                Next
            Next
            ' Columns.Add with only a name creates a String column, so STT holds "1", "2", and so
            ' on. The numbers are assigned after de-duplication, so they stay consecutive.
            dt.Columns.Add("STT")
            For i As Integer = 0 To dt.Rows.Count - 1
                dt.Rows(i).Item("STT") = i + 1
            Next
            Return dt
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sends both ReportName and Code and returns the parsed table as it arrives, with no
    ''' de-duplication and no numbering.
    ''' </summary>
    Public Function BaoCao_Load(ReportName As String, Code As String) As DataTable

        Dim client = New WebClient()
        Dim url = New Uri(URL_API & "/ReportShare/BaoCao_Load")
        Dim model As New ReportShareModel
        Try
            client.Headers("content-type") = "application/json"
            client.Headers.Add("Authorization", token)
            model.ReportName = ReportName
            model.Code = Code

            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(model, Newtonsoft.Json.Formatting.Indented))
            Dim rs As Byte() = client.UploadData(url, "post", bytes)
            Dim returnMessage As String
            client.Encoding = System.Text.Encoding.UTF8
            returnMessage = client.Encoding.GetString(rs)

            Dim data = JsonConvert.DeserializeObject(Of String)(returnMessage)

            Dim _JsonSerializerSettings As New JsonSerializerSettings()
            _JsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore
            Dim dt = JsonConvert.DeserializeObject(Of DataTable)(data, _JsonSerializerSettings)

            Return dt
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The raw response text is returned unparsed and used verbatim as the Authorization header.
    ''' The account is the ReportShareUserName and ReportSharePassword appSettings keys.
    ''' </summary>
    Public Function getToken(url As String) As String


        Dim client = New WebClient()
        ' Using a dictionary makes the keys UserName and UserPassword the JSON property names in
        ' the login body.
        Dim model As New Dictionary(Of String, Object)
        model.Add("UserName", System.Configuration.ConfigurationManager.AppSettings("ReportShareUserName"))
        model.Add("UserPassword", System.Configuration.ConfigurationManager.AppSettings("ReportSharePassword"))
        Try
            client.Headers("content-type") = "application/json"
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(model, Newtonsoft.Json.Formatting.Indented))
            ' The login path is appended to the url argument rather than to URL_API.
            Dim rs As Byte() = client.UploadData(url & "/Account/LoginToken", "post", bytes)
            Dim returnMessage As String
            returnMessage = System.Text.Encoding.UTF8.GetString(rs)

            Return returnMessage

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
End Class
#Region "ModelAPI"
''' <summary>
''' This is the request body for all three load endpoints. Every property starts as an empty string,
''' so properties left unset are serialized as "" rather than null.
''' </summary>
Public Class ReportShareModel
    Private mCode As String = ""
    Public Property Code() As String
        Get
            Return mCode
        End Get
        Set(value As String)
            mCode = value
        End Set
    End Property
    Private mName As String = ""
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(value As String)
            mName = value
        End Set
    End Property
    Private mReportName As String = ""
    Public Property ReportName() As String
        Get
            Return mReportName
        End Get
        Set(value As String)
            mReportName = value
        End Set
    End Property
    Private mReportNote As String = ""
    Public Property ReportNote() As String
        Get
            Return mReportNote
        End Get
        Set(value As String)
            mReportNote = value
        End Set
    End Property
    ''' <summary>
    ''' The JSON key comes from the property name, Chia_se, not from the backing field.
    ''' </summary>
    Private mShared As String = ""
    Public Property Chia_se() As String
        Get
            Return mShared
        End Get
        Set(value As String)
            mShared = value
        End Set
    End Property
End Class
#End Region
