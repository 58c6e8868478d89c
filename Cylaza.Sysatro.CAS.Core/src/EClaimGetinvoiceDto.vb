''' <summary>
''' Carries the filter inputs for fetching invoices as settable properties with no behaviour. These
''' are reference and user strings, a set of Boolean switches, text selector values, and a date
''' range from Fdate to Tdate. Nothing here checks that Fdate precedes Tdate or that any string is
''' filled in. Until a property is set, it keeps its type's default: Nothing, False or
''' Date.MinValue.
''' </summary>
Public Class EClaimGetinvoiceDto
    Public Property hidrefno() As String
    Public Property subrefno() As String
    Public Property ChkTop() As Boolean
    Public Property UserID() As String
    Public Property topclaim() As String
    Public Property Chkpendbills() As Boolean
    Public Property ChkExclude() As Boolean
    Public Property ChkInclude() As Boolean
    Public Property ChkPharm() As Boolean
    Public Property ChkNetwork() As Boolean
    Public Property TPAval() As String
    Public Property Insval() As String
    Public Property SplitVal() As String
    Public Property Ttextn() As String
    Public Property MHCode() As String
    Public Property Hospmulti() As String
    Public Property sSelected() As String
    Public Property Fdate() As Date
    Public Property Tdate() As Date

End Class
