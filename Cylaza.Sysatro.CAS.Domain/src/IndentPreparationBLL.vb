' Gives callers the indent preparation operations: numbering lookups, outlet, medicine, supplier
' and authority lists, pending requisitions, item stock and purchase history, saving an indent,
' and reading indents back for viewing or printing. Each method creates a fresh
' IndentPreparationDAL, forwards its arguments in the same order and returns the DAL's result
' unchanged. As a result, no state is shared between calls and no call order is required. None of
' the methods checks its inputs or handles exceptions, so failures from the DAL propagate to the
' caller.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class IndentPreparationBLL

    ''' <summary>
    ''' The public name differs from the DAL member it calls: this method forwards IN_NO to
    ''' FetchlastIndentNO.
    ''' </summary>
    Public Function FetchIndentNO(ByVal IN_NO As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.FetchlastIndentNO(IN_NO)
    End Function
    Public Function FetchIncSLNO(ByVal MHCODE As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.FetchIncSLNO(MHCODE)
    End Function
    ''' <summary>
    ''' An omitted filter is forwarded as an empty string, and the table from the DAL is returned
    ''' without change.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal sFilter As String = "") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Dim dt As DataTable = _IndentPreparationDAL.GetOutlets(sFilter)
        Return dt
    End Function
    ''' <summary>
    ''' Only stcode is required; the five optional filters default to empty strings and are passed
    ''' by position. Because every argument is a String, reordering the parameters here or in the
    ''' DAL would silently swap filter values without a compile error.
    ''' </summary>
    Public Function GetMedicine(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal medtype As String = "", Optional ByVal pucslno As String = "", Optional ByVal sWord As String = "") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Dim dt As DataTable = _IndentPreparationDAL.GetMedicine(stcode, sFilter, SuCode, medtype, pucslno, sWord)
        Return dt
    End Function

    ''' <summary>
    ''' All four arguments are Strings with empty defaults and are matched to the DAL by position,
    ''' so their order must stay aligned with GetSupplier in the DAL.
    ''' </summary>
    Public Function GetSupplier(Optional ByVal sFilter As String = "", Optional ByVal itcode As String = "", Optional ByVal sGst As String = "", Optional ByVal sFrom As String = "") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Dim dt As DataTable = _IndentPreparationDAL.GetSupplier(sFilter, itcode, sGst, sFrom)
        Return dt
    End Function


    Public Function GetAuthority(Optional ByVal sFilter As String = "") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Dim dt As DataTable = _IndentPreparationDAL.GetAuthority(sFilter)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the DAL's String result directly. When the caller saves without them, param and
    ''' reqSlno default to empty strings.
    ''' </summary>
    Public Function SaveIndentPreparation(ByVal Indentmas As IndentPreparationDto, Optional ByVal param As String = "", Optional ByVal reqSlno As String = "") As String
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.SaveIndentPreparation(Indentmas, param, reqSlno)
    End Function

    ''' <summary>
    ''' The reqCode argument is a single Char, not a String. Among the optional arguments, only
    ''' sType defaults to a non-empty value, "O", and nMaxitem defaults to 0. All ten arguments are
    ''' forwarded by position.
    ''' </summary>
    Public Function GetPendingRequesition(ByVal reqCode As Char, ByVal StCode As String, ByVal MhCode As String, Optional ByVal OuCode As String = "", Optional ByVal Pparam As String = "", Optional ByVal nMaxitem As Integer = 0, Optional ByVal SrcSlno As String = "", Optional ByVal sItCode As String = "", Optional ByVal sType As String = "O", Optional ByVal sFrom As String = "") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetPendingRequesition(reqCode, StCode, MhCode, OuCode, Pparam, nMaxitem, SrcSlno, sItCode, sType, sFrom)
    End Function

    ''' <summary>
    ''' Returns the DAL's String answer for one item in one store without interpreting it.
    ''' </summary>
    Public Function CheckItemPendingOrder(ByVal ItemCode As String, ByVal StCode As String) As String
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.CheckItemPendingOrder(ItemCode, StCode)
    End Function
    ''' <summary>
    ''' ReorderLevel is taken as a String and passed through without conversion. As in
    ''' GetPendingRequesition, sType defaults to "O".
    ''' </summary>
    Public Function GetStockInOutletitems(ByVal OuCode As String, ByVal StoreCode As String, ByVal ReorderLevel As String, Optional ByVal pparam As String = "", Optional ByVal sType As String = "O") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetStockInOutletitems(OuCode, StoreCode, ReorderLevel, pparam, sType)
    End Function
    ''' <summary>
    ''' This is the store-level counterpart of GetStockInOutletitems. It takes no outlet code and
    ''' adds two optional filters, AbcClass and MedCategory, both empty by default.
    ''' </summary>
    Public Function GetStockInStoreitems(ByVal StoreCode As String, ByVal ReorderLevel As String, Optional ByVal pparam As String = "", Optional ByVal AbcClass As String = "", Optional ByVal MedCategory As String = "", Optional ByVal sType As String = "O") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetStockInStoreitems(StoreCode, ReorderLevel, pparam, AbcClass, MedCategory, sType)
    End Function
    Public Function GetStoreParameters(ByVal StoreCode As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetStoreParameters(StoreCode)
    End Function
    Public Function GetStockInLocation(ByVal ItmCode As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetStockInLocation(ItmCode)
    End Function

    ''' <summary>
    ''' Forwards only the item code, with no store code, unlike
    ''' GetlastParamDayspurchasenadIssuedQuty just below.
    ''' </summary>
    Public Function GetlastThreePurchaseDetails(ByVal ItmCode As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetlastThreePurchaseDetails(ItmCode)
    End Function
    Public Function GetlastParamDayspurchasenadIssuedQuty(ByVal ItmCode As String, ByVal StoreCode As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetlastParamDayspurchasenadIssuedQuty(ItmCode, StoreCode)
    End Function
    Public Function GetIndentView(ByVal StoreCode As String, ByVal _filter As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetIndentView(StoreCode, _filter)
    End Function
    ''' <summary>
    ''' Uses the same InCode key as GetIndentPreparationDetails, but the two read separate tables
    ''' from the DAL.
    ''' </summary>
    Public Function GetIndentPreparationMasterDetails(ByVal InCode As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetIndentPreparationMasterDetails(InCode)
    End Function
    Public Function GetIndentPreparationDetails(ByVal InCode As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetIndentPreparationDetails(InCode)
    End Function
    Public Function GetIndentPrintDetails(ByVal IncCode As String) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetIndentPrintDetails(IncCode)
    End Function
    ''' <summary>
    ''' Every argument is optional. The #12:00:00 AM# defaults equal Date.MinValue, so omitted sales
    ''' dates reach the DAL as that value, and datedif and nMaxItems default to 0. Note that
    ''' nMaxItems is a Long here, while nMaxitem in GetPendingRequesition is an Integer.
    ''' </summary>
    Public Function GetStockInHospital(Optional ByVal medtype As String = "", Optional ByVal storecode As String = "", Optional ByVal orderprepqty As String = "", Optional ByVal salesfrom As Date = #12:00:00 AM#, Optional ByVal salesto As Date = #12:00:00 AM#, Optional ByVal datedif As Integer = 0, Optional ByVal nMaxItems As Long = 0, Optional ByVal sExcludeTodayIndent As String = "") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetStockInHospital(medtype, storecode, orderprepqty, salesfrom, salesto, datedif, nMaxItems, sExcludeTodayIndent)
    End Function
    Public Function GetMedicineType() As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetMedicineType
    End Function
    Public Function GetOfrDetlsForSale(ByVal mhcode As String, Optional ByVal ItemCode As String = "", Optional ByVal supcode As String = "") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetOfrDetlsForSale(mhcode, ItemCode, supcode)
    End Function
    ''' <summary>
    ''' Keyed by outlet code rather than store code, with empty-string defaults for the filter,
    ''' supplier and item code.
    ''' </summary>
    Public Function GetAlternateMedicineDetailsForIssue(ByVal ouCode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal itCode As String = "") As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetAlternateMedicineDetailsForIssue(ouCode, sFilter, SuCode, itCode)
    End Function
    ''' <summary>
    ''' The end date tdate comes before the start date fdate and is passed to the DAL in that same
    ''' order, so callers must supply the end date first. Swapping them compiles without complaint
    ''' because both are DateTime.
    ''' </summary>
    Public Function GetIndentViewpreview(ByVal StoreCode As String, ByVal tdate As DateTime, ByVal fdate As DateTime) As DataTable
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        Return _IndentPreparationDAL.GetIndentViewpreview(StoreCode, tdate, fdate)
    End Function
    ''' <summary>
    ''' Returns whatever the DAL reports for the item under the given PO serial. If the DAL throws,
    ''' the exception propagates instead of the method returning False.
    ''' </summary>
    Public Function updatepoitemsdet(ByVal pocslno As String, ByVal itcode As String) As Boolean
        Dim bl As Boolean = False
        Dim _IndentPreparationDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.IndentPreparationDAL()
        bl = _IndentPreparationDAL.updatepoitemsdet(pocslno, itcode)
        Return bl
    End Function
End Class
