' Exposes indent authorization, consumption lookups, purchase-order request data and quotation
' linking to callers by forwarding each call unchanged to IndentAuthorizeDAL. Every method builds
' its own DAL instance and returns that instance's result directly, so the class keeps no state
' and its methods need no call order. No method validates arguments or catches exceptions, so
' whatever the DAL returns or throws reaches the caller as is.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class IndentAuthorizeBLL

    ''' <summary>
    ''' Dates arrive as strings and are passed through unparsed. Omitted optional arguments reach
    ''' the DAL as empty strings, whereas AuthorizeloadNew takes typed Date values.
    ''' </summary>
    Public Function Authorizeload(ByVal ST_CODE As String, Optional ByVal indentNo As String = "", Optional ByVal fdate As String = "", Optional ByVal todate As String = "") As DataTable
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.Authorizeload(ST_CODE, indentNo, fdate, todate)
    End Function
    Public Function consumptiondays(ByVal ST_CODE As String, ByVal days As Integer) As DataTable
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.consumptiondays(ST_CODE, days)
    End Function
    ''' <summary>
    ''' The list is handed over whole, even when it is empty, and the Boolean result comes straight
    ''' from the DAL.
    ''' </summary>
    Public Function saveindentauthorize(ByVal IndentAut As List(Of IndentAuthorizeDto)) As Boolean
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.saveindentauthorize(IndentAut)
    End Function
    ''' <summary>
    ''' The #12:00:00 AM# default has no date part, so it equals Date.MinValue. An omitted fromdate
    ''' or todate therefore reaches the DAL as that value, and an omitted days reaches it as 0.
    ''' </summary>
    Public Function AuthorizeloadNew(ByVal ST_CODE As String, Optional ByVal fromdate As Date = #12:00:00 AM#, Optional ByVal todate As Date = #12:00:00 AM#, Optional ByVal days As Integer = 0, Optional ByVal medtype As String = "") As DataTable
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.AuthorizeloadNew(ST_CODE, fromdate, todate, days, medtype)
    End Function
    ''' <summary>
    ''' The status and sFrom arguments default to empty strings. This method reads through
    ''' IndentAuthorizeDAL, not IndentPreparationDAL.
    ''' </summary>
    Public Function GetIndentPreparationDetailsForAuth(ByVal InCode As String, Optional ByVal status As String = "", Optional ByVal sFrom As String = "") As DataTable
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.GetIndentPreparationDetailsForAuth(InCode, status, sFrom)
    End Function
    Public Function saveindentauthorizeNew(ByVal ListIndentAut As List(Of IndentAuthorizeDto)) As Boolean
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.saveindentauthorizeNew(ListIndentAut)
    End Function
    ''' <summary>
    ''' Takes the same dates and medtype as AuthorizeloadNew, with the same defaults, but has no
    ''' days argument.
    ''' </summary>
    Public Function GetPORequestData(ByVal ST_CODE As String, Optional ByVal fromdate As Date = #12:00:00 AM#, Optional ByVal todate As Date = #12:00:00 AM#, Optional ByVal medtype As String = "") As DataTable
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.GetPORequestData(ST_CODE, fromdate, todate, medtype)
    End Function
    Public Function GetLastQtnforAutognrt(Optional ByVal ItemCodes As String = "") As DataTable
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.GetLastQtnforAutognrt(ItemCodes)
    End Function
    ''' <summary>
    ''' Takes a list of StoreQuotationLinking rather than IndentAuthorizeDto, forwards it whole and
    ''' returns the DAL's Boolean.
    ''' </summary>
    Public Function SaveQuotationLinkingHospitalData(ByVal ListStoreQuotationLinking As List(Of StoreQuotationLinking)) As Boolean
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.SaveQuotationLinkingHospitalData(ListStoreQuotationLinking)

    End Function

    ''' <summary>
    ''' Has the same parameters and defaults as AuthorizeloadNew, forwarded in the same order to a
    ''' separate DAL query.
    ''' </summary>
    Public Function PORequestMastData(ByVal ST_CODE As String, Optional ByVal fromdate As Date = #12:00:00 AM#, Optional ByVal todate As Date = #12:00:00 AM#, Optional ByVal days As Integer = 0, Optional ByVal medtype As String = "") As DataTable
        Dim _IndentAuthorizeDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentAuthorizeDAL()
        Return _IndentAuthorizeDAL.PORequestMastData(ST_CODE, fromdate, todate, days, medtype)
    End Function

End Class
