' Data classes that Json.NET fills from a balance inquiry response. inquiryOutput holds account
' details and period totals, together with a statusOutput and a list of transactionsOutput, and
' each transactionsOutput can carry an agencyOutput. Every value, including balances, amounts and
' dates, is kept as a string, so code that reads them must parse them itself.
Imports Newtonsoft.Json

''' <summary>
''' Json.NET matches JSON keys to these members by name without regard to case, so renaming a member
''' stops it from being filled.
''' </summary>
Public Class inquiryOutput
    Public Property requestId As String
    Public Property providerId As String
    Public Property merchantId As String
    Public Property status As statusOutput
    Public Property account As String
    Public Property companyName As String
    Public Property accountType As String
    Public Property curency As String
    Public Property accountBal As String
    Public Property availableBal As String
    Public Property openningBal As String
    Public Property closingBal As String
    Public Property fromDate As String
    Public Property totalCredit As String
    Public Property numberCreditTransaction As String
    Public Property totalDebit As String
    Public Property toDate As String
    Public Property numberDebitTransaction As String
    Public Property fromTime As String
    Public Property toTime As String
    ''' <summary>
    ''' This is a public field rather than a property, and Json.NET still fills it because it binds
    ''' public fields by default. It stays Nothing when the response has no transactions key.
    ''' </summary>
    Public transactions As List(Of transactionsOutput)
    Public Property clientIP As String
    Public Property language As String
    Public Property signature As String
End Class

Public Class statusOutput
    Public Property code As String
    Public Property message As String
End Class

Public Class transactionsOutput
    Public Property order As String
    Public Property transactionDate As String
    Public Property transactionContent As String
    Public Property mtId As String
    Public Property debit As String
    Public Property credit As String
    Public Property accountBal As String
    Public Property transactionNumber As String
    Public Property corresponsiveAccount As String
    Public Property corresponsiveAccountName As String
    ''' <summary>
    ''' This is a public field like transactions, filled the same way, and it stays Nothing when a
    ''' transaction has no agency object.
    ''' </summary>
    Public agency As agencyOutput
    Public Property corresponsiveBankName As String
    Public Property corresponsiveBankId As String
    Public Property serviceBranchId As String
    Public Property serviceBankName As String
    Public Property channel As String
End Class

Public Class agencyOutput
    Public Property account As String
    Public Property branchCode As String
    Public Property name As String
    Public Property productType As String
    Public Property productName As String
End Class
