' Exposes the radiology module's data operations to callers as a thin layer over RadiologyDAL.
' Every public method creates a new RadiologyDAL, calls the method of the same name on it, and
' returns that result. Arguments are passed through unchanged and in the same order. Nothing is
' validated, cached or transformed here, so filtering, persistence and any defaults beyond the
' optional parameter values are decided by the data layer. Several methods declare no return type,
' and one parameter has no type, which VB accepts only with Option Strict Off; those return or
' take Object, so callers must convert the values themselves.
#Region "Imports"
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web
#End Region

''' <summary>
''' The class has no fields, so its methods share no state and one instance gives the same results
''' as a new instance per call. Each method builds its own RadiologyDAL, so no data-layer object is
''' reused between two calls made through this class.
''' </summary>
Public Class RadiologyBLL

#Region "Function Get Parameter Data"
    ''' <summary>
    ''' The DTO is returned exactly as the data layer builds it, including Nothing if the data layer
    ''' returns that, so callers should check it before reading settings from it.
    ''' </summary>
    Public Function GetRadiologyParaMeterSettings(ByVal Mh_code As String, ByVal ou_code As String) As RadiologyParameterDTO
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyParaMeterSettings(Mh_code, ou_code)
    End Function
    ''' <summary>
    ''' Returns a single String rather than a table, so a caller gets only the one value the data
    ''' layer chooses for this Mh_Code.
    ''' </summary>
    Public Function GetRadiooutlet(ByVal Mh_Code As String) As String
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiooutlet(Mh_Code)
    End Function
#End Region

#Region "Function Save Parameter Data"
    ''' <summary>
    ''' The Boolean comes straight from the data layer. No field of the DTO is checked here, so
    ''' incomplete or empty values reach the save unchanged.
    ''' </summary>
    Public Function SaveRadiologyParameter(ByVal RadparamDTO As RadiologyParameterDTO) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.SaveRadiologyParameter(RadparamDTO)
    End Function
#End Region

#Region "Get GetInvestigations"
    ''' <summary>
    ''' When _Filter is omitted it is forwarded as an empty string, not Nothing, so the data layer
    ''' receives a string unless a caller passes Nothing explicitly. The same holds for every other
    ''' optional String filter in this class.
    ''' </summary>
    Public Function GetInvestigations(ByVal Ou_Code As String, ByVal MH_CODE As String, Optional ByVal _Filter As String = "") As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetInvestigations(Ou_Code, MH_CODE, _Filter)
    End Function
#End Region

#Region "GetBillSearchDetails"
    ''' <summary>
    ''' Uses the same argument pattern as GetInvestigations: outlet code, Mh_Code, then an optional
    ''' filter that defaults to an empty string.
    ''' </summary>
    Public Function GetBillSearchDetails(ByVal Ou_Code As String, ByVal Mh_Code As String, Optional ByVal _Filter As String = "") As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetBillSearchDetails(Ou_Code, Mh_Code, _Filter)
    End Function
#End Region

#Region "GetResultStatus"
    ''' <summary>
    ''' nEditRights defaults to 0 when omitted. Any meaning given to 0 versus other values is
    ''' decided in the data layer, since the value is only forwarded here.
    ''' </summary>
    Public Function GetResultStatus(ByVal Ou_Code As String, ByVal Mh_Code As String, Optional ByVal _Filter As String = "", Optional ByVal nEditRights As Integer = 0) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetResultStatus(Ou_Code, Mh_Code, _Filter, nEditRights)
    End Function
#End Region

#Region "GetResultEntryDetails"
    ''' <summary>
    ''' The flags OrderAcceptenceRequired, ShowProcedure and sAssign all default to "N". sPcCode and
    ''' sAssignedDr default to empty strings. A caller that omits all of them gets the "N" and empty
    ''' settings, because the eleven arguments are forwarded positionally with nothing derived in
    ''' between.
    ''' </summary>
    Public Function GetResultEntryDetails(ByVal N_Submenu As String, ByVal Ou_Code As String, ByVal pg_codes As String, ByVal FrmDate As Date, ByVal ToDate As Date, Optional ByVal _Filter As String = "", Optional ByVal OrderAcceptenceRequired As Char = "N"c, Optional ByVal ShowProcedure As String = "N", Optional ByVal sAssign As String = "N", Optional ByVal sPcCode As String = "", Optional ByVal sAssignedDr As String = "") As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetResultEntryDetails(N_Submenu, Ou_Code, pg_codes, FrmDate, ToDate, _Filter, OrderAcceptenceRequired, ShowProcedure, sAssign, sPcCode, sAssignedDr)
    End Function

#End Region

#Region "GetResultVerificationList"
    ''' <summary>
    ''' sPcCode is declared without ByVal, which VB treats as ByVal, so the data layer cannot change
    ''' the caller's variable through it.
    ''' </summary>
    Public Function GetResultVerificationList(ByVal Ou_Code As String, ByVal pg_code As String, ByVal FrmDate As Date, ByVal ToDate As Date, Optional sPcCode As String = "") As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetResultVerificationList(Ou_Code, pg_code, FrmDate, ToDate, sPcCode)
    End Function
#End Region

#Region "Save RadiologyResult Verifications"
    ''' <summary>
    ''' The whole list is handed over in one call, so however the data layer handles the list, this
    ''' method returns a single Boolean for all of it.
    ''' </summary>
    Public Function SaveRadiologyResultVerification(ByVal lstDTO As List(Of RadiologyResultVerificatioDTO)) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.SaveRadiologyResultVerification(lstDTO)
    End Function
#End Region

#Region "Get Delivery Details"
    ''' <summary>
    ''' OuCode is typed Object, so any value compiles here, and conversion to whatever the data
    ''' layer needs happens there, at run time.
    ''' </summary>
    Public Function GetDeliveryDetails(ByVal OuCode As Object, ByVal PgCode As String, ByVal Fdate As Date, ByVal Tdate As Date) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetDeliveryDetails(OuCode, PgCode, Fdate, Tdate)
    End Function

    ''' <summary>
    ''' Takes the same four arguments as GetDeliveryDetails and differs only in the data-layer
    ''' method it calls.
    ''' </summary>
    Public Function GetReDeliveryDetails(ByVal OuCode As Object, ByVal PgCode As String, ByVal Fdate As Date, ByVal Tdate As Date) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetReDeliveryDetails(OuCode, PgCode, Fdate, Tdate)
    End Function
#End Region

#Region "Save Delivery Details"

    ''' <summary>
    ''' Has no As clause on the function, so it returns Object. Callers must cast whatever
    ''' SaveDelivery returns in the data layer.
    ''' </summary>
    Public Function SaveDelivery(ByVal RadDeliDTo As RadiologyResultDeliveryDTO)
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.SaveDelivery(RadDeliDTo)
    End Function

#End Region

#Region "Get Result Print"
    ''' <summary>
    ''' DateType is forwarded as a plain string alongside the Fdate and Tdate range. Which date
    ''' column that string selects is decided in the data layer.
    ''' </summary>
    Public Function GetResultPrint(ByVal OuCode As String, ByVal PgCode As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal Mh_Code As String, ByVal DateType As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetResultPrint(OuCode, PgCode, Fdate, Tdate, Mh_Code, DateType)
    End Function

#End Region

#Region "Get Result For Printing"
    ''' <summary>
    ''' BillNos is forwarded as one string. Any parsing of its contents happens outside this class.
    ''' </summary>
    Public Function GetResultForPrinting(ByVal BillNos As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetResultForPrinting(BillNos)
    End Function

    ''' <summary>
    ''' The arguments are reordered by name only. They reach the data layer in the same positional
    ''' order as declared here: BmcSlno, BmcCnt, pd_code, mh_code.
    ''' </summary>
    Public Function GetRadiologyResultDetilsForprint(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal pd_code As String, ByVal mh_code As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyResultDetilsForprint(BmcSlno, BmcCnt, pd_code, mh_code)
    End Function

    ''' <summary>
    ''' When bmno and pdcode are omitted they are forwarded as empty strings, so callers that know
    ''' only bmcslno and bmccnt can still call this.
    ''' </summary>
    Public Function GetPatientInfoInPrint(ByVal bmcslno As String, ByVal bmccnt As String, Optional ByVal bmno As String = "", Optional ByVal pdcode As String = "") As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetPatientInfoInPrint(bmcslno, bmccnt, bmno, pdcode)
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object even though the neighbouring lookups
    ''' return DataTable.
    ''' </summary>
    Public Function GetScanDoctors(ByVal HoCode As String)
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetScanDoctors(HoCode)
    End Function
#End Region

#Region "Save Print status"
    ''' <summary>
    ''' Returns one Boolean for the whole list of print-status DTOs.
    ''' </summary>
    Public Function SavePrintStatus(ByVal radPrintStausList As List(Of RadiolyPrintStatusDTO)) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.SavePrintStatus(radPrintStausList)
    End Function
#End Region

#Region "GetRdioLoigyPrint Data"
    Public Function GetRadiologyContrastDetails(ByVal ScanNo As String) As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyContrastDetails(ScanNo)
    End Function

    ''' <summary>
    ''' The argument order here is BmcSlno, pd_code, BmcCnt, which differs from
    ''' GetRadiologyResultDetilsForprint. Positional callers must follow this order.
    ''' </summary>
    Public Function GetRadiologyFilimDetails(ByVal BmcSlno As String, ByVal pd_code As String, ByVal BmcCnt As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyFilimDetails(BmcSlno, pd_code, BmcCnt)
    End Function

    ''' <summary>
    ''' Keyed by ScanNo alone. GetScanNo below returns a table from which callers can take a scan
    ''' number.
    ''' </summary>
    Public Function GetRadiologyResult(ByVal ScanNo As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyResult(ScanNo)
    End Function

    ''' <summary>
    ''' Takes the same bill serial, count and procedure code keys as the print lookups and returns a
    ''' DataTable, not a single value.
    ''' </summary>
    Public Function GetScanNo(ByVal bmcsalno As String, ByVal bmccnt As String, ByVal pdCode As String) As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetScanNo(bmcsalno, bmccnt, pdCode)
    End Function

    Public Function GetResultEntryDetailsFromBill(ByVal bmcsalno As String, ByVal pdCode As String) As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetResultEntryDetailsFromBill(bmcsalno, pdCode)
    End Function

    ''' <summary>
    ''' DpcType defaults to the character "R" when omitted. Other values can be passed to request a
    ''' different doctor type from the data layer.
    ''' </summary>
    Public Function GetRadiologyDoctors(ByVal MH_Code As String, Optional ByVal _Filter As String = "", Optional ByVal DpcType As Char = "R"c) As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyDoctors(MH_Code, _Filter, DpcType)
    End Function
    ''' <summary>
    ''' The argument order is BmcSlNo, BmcCnt, Pd_Code, matching GetScanNo.
    ''' </summary>
    Public Function GetRadiologyBookingDetails(ByVal BmcSlNo As String, ByVal BmcCnt As String, ByVal Pd_Code As String) As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyBookingDetails(BmcSlNo, BmcCnt, Pd_Code)
    End Function


    Public Function GetContrastsMaster(ByVal MhCode As String, Optional ByVal _Filter As String = "") As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetContrastsMaster(MhCode, _Filter)
    End Function

    ''' <summary>
    ''' Takes only an optional filter, with no hospital or outlet code, so any scoping of the film
    ''' master list is left to the data layer.
    ''' </summary>
    Public Function GetFilmDetailsMaster(Optional ByVal _Filter As String = "") As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetFilmDetailsMaster(_Filter)
    End Function
#End Region

#Region "Waiting List and Mark Arrival"
    ''' <summary>
    ''' Declaring the variable As RadiologyDAL = New RadiologyDAL() is equivalent to Dim ... As New
    ''' RadiologyDAL() used earlier. Both forms create a fresh instance per call. ArrivalMark is
    ''' forwarded as a string filter alongside the appointment date.
    ''' </summary>
    Public Function GetWaitingPatientsForAppointment(ByVal AppDate As DateTime, ByVal MhCode As String, ByVal ArrivalMark As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetWaitingPatientsForAppointment(AppDate, MhCode, ArrivalMark)
    End Function

#End Region

#Region "Get Charge Status"
    ''' <summary>
    ''' Returns a String for the hospital code. Callers must interpret it themselves, because no
    ''' conversion to a Boolean or enum is done here.
    ''' </summary>
    Public Function GetChargeStatusForHospital(ByVal MhCode As String) As String
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetChargeStatusForHospital(MhCode)
    End Function
#End Region

#Region "Save Result Entry"
    ''' <summary>
    ''' The saved DTO is returned rather than a Boolean, so callers can read values the data layer
    ''' sets during the save. The four optional strings default to empty when omitted.
    ''' </summary>
    Public Function SaveResultEntry(ByVal RadResultEntryDTo As RadiologyResultMainDTO, Optional ByVal sAssignedDoctors As String = "", Optional ByVal sPdCode As String = "", Optional ByVal sBmcSlno As String = "", Optional ByVal sBmcCnt As String = "") As RadiologyResultMainDTO
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.SaveResultEntry(RadResultEntryDTo, sAssignedDoctors, sPdCode, sBmcSlno, sBmcCnt)
    End Function
#End Region

#Region "Report Return"
    ''' <summary>
    ''' An omitted FrmDate or ToDate is Nothing, which for Date is Date.MinValue (1 January 0001).
    ''' The data layer therefore cannot tell an omitted date from an explicit MinValue.
    ''' </summary>
    Public Function GetReportReturnData(ByVal MhCode As String, ByVal OutletCode As String, ByVal UserCode As String, ByVal SearchVal As String, ByVal SearchType As String, Optional ByVal FrmDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetReportReturnData(MhCode, OutletCode, UserCode, SearchVal, SearchType, FrmDate, ToDate)
    End Function

    ''' <summary>
    ''' Returns one Boolean for the whole list of report-return DTOs.
    ''' </summary>
    Public Function SaveReportReturn(ByVal LstReportReturn As List(Of RadiologyReportReturnDTO)) As Boolean
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.SaveReportReturn(LstReportReturn)
    End Function

#End Region

#Region "Order Acceptance"
    ''' <summary>
    ''' Every parameter is optional. A call with no arguments forwards empty strings for the codes
    ''' and filters and Date.MinValue for both dates.
    ''' </summary>
    Public Function GetListOfTestForOrderAcceptance(Optional ByVal Ou_Code As String = "", Optional ByVal pg_codes As String = "", Optional ByVal frmDate As Date = Nothing, Optional ByVal toDate As Date = Nothing, Optional ByVal Mh_Code As String = "", Optional ByVal sFilter As String = "", Optional ByVal rightFilter As String = "") As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetListOfTestForOrderAcceptance(Ou_Code, pg_codes, frmDate, toDate, Mh_Code, sFilter, rightFilter)
    End Function

    ''' <summary>
    ''' Takes no arguments, so the same film-size table is requested on every call.
    ''' </summary>
    Public Function GetFilmSize() As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetFilmSize()
    End Function

    ''' <summary>
    ''' baseYear and baseHospital are the same pair that UpdateOrderAcceptance takes. This method
    ''' only reads and returns a DataTable; it does not reserve or update anything itself.
    ''' </summary>
    Public Function GetNextOrderNo(ByVal baseYear As Integer, ByVal baseHospital As String) As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetNextOrderNo(baseYear, baseHospital)
    End Function

    ''' <summary>
    ''' LastDeliveryNumber is forwarded as a string together with the order list and the year and
    ''' hospital keys, and a single Boolean is returned for the whole batch.
    ''' </summary>
    Public Function UpdateOrderAcceptance(ByVal orderList As List(Of RadiologyOrderAcceptanceDTO), ByVal LastDeliveryNumber As String, ByVal baseYear As Integer, ByVal baseHospital As String) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.UpdateOrderAcceptance(orderList, LastDeliveryNumber, baseYear, baseHospital)
    End Function

#End Region

#Region "BAck days and Search Val populate"
    ''' <summary>
    ''' Returns an Integer. An omitted MhCode is forwarded as an empty string.
    ''' </summary>
    Public Function GetRADBackdaysParameter(Optional ByVal MhCode As String = "") As Integer
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRADBackdaysParameter(MhCode)
    End Function

    ''' <summary>
    ''' An omitted Searchval is forwarded as an empty string.
    ''' </summary>
    Public Function GetPatientTypes(Optional ByVal Searchval As String = "") As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetPatientTypes(Searchval)
    End Function

#End Region

#Region "Result Cancellation"
    ''' <summary>
    ''' Uses the same search arguments as GetReportReturnData, but here the dates are required
    ''' DateTime values. callfrom defaults to an empty string and is passed last.
    ''' </summary>
    Public Function GetDataForResultCancellation(ByVal MhCode As String, ByVal OutletCode As String, ByVal UserCode As String, ByVal SearchVal As String, ByVal SearchType As String, ByVal dFrmDate As DateTime, ByVal dToDate As DateTime, Optional ByVal callfrom As String = "") As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetDataForResultCancellation(MhCode, OutletCode, UserCode, SearchVal, SearchType, dFrmDate, dToDate, callfrom)
    End Function

    ''' <summary>
    ''' Takes no arguments and returns the error-type table used alongside the cancellation calls.
    ''' </summary>
    Public Function GetErrorTypes() As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetErrorTypes()
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object. SaveCancelOrderAcceptance takes the same
    ''' RadiologyResultCancelDTO list.
    ''' </summary>
    Public Function SaveCancelResult(ByVal LstCancelData As List(Of RadiologyResultCancelDTO))
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.SaveCancelResult(LstCancelData)
    End Function
#End Region

    ''' <summary>
    ''' An omitted Outlet is forwarded as an empty string. The search variant below adds a required
    ''' date range in front.
    ''' </summary>
    Public Function GetPendingProcedures(Optional ByVal Outlet As String = "") As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetPendingProcedures(Outlet)
    End Function

    ''' <summary>
    ''' DateFrm and DateTo are required here, unlike the optional dates elsewhere in this class, so
    ''' Date.MinValue reaches the data layer only if a caller passes it explicitly.
    ''' </summary>
    Public Function GetPendingProceduresSrch(ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal Outlet As String = "") As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetPendingProceduresSrch(DateFrm, DateTo, Outlet)
    End Function

    ''' <summary>
    ''' Takes a list of RadiologyResultDeliveryDTO, whereas SaveDelivery takes one DTO, and returns
    ''' a Boolean instead of Object.
    ''' </summary>
    Public Function SaveDeliveryOnPrinting(ByVal RadDeliDToList As List(Of RadiologyResultDeliveryDTO)) As Boolean
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.SaveDeliveryOnPrinting(RadDeliDToList)
    End Function

#Region "DashBoard"
    ''' <summary>
    ''' Type and CostCnt are forwarded as strings with MhCode. The dashboard queries below repeat
    ''' this pattern, some without CostCnt.
    ''' </summary>
    Public Function GetMachineWiseTestDashboard(ByVal MhCode As String, ByVal Type As String, ByVal CostCnt As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetMachineWiseTestDashboard(MhCode, Type, CostCnt)
    End Function


    ''' <summary>
    ''' Unlike the machine-wise and top-radiologist queries, this one takes no CostCnt argument.
    ''' </summary>
    Public Function GetCategoryWiseTestDashboard(ByVal MhCode As String, ByVal Type As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetCategoryWiseTestDashboard(MhCode, Type)
    End Function

    ''' <summary>
    ''' Takes the same three arguments, in the same order, as GetMachineWiseTestDashboard.
    ''' </summary>
    Public Function GetTopRadiologistsDashboard(ByVal MhCode As String, ByVal Type As String, ByVal CostCnt As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetTopRadiologistsDashboard(MhCode, Type, CostCnt)
    End Function

    ''' <summary>
    ''' Keyed by MhCode alone.
    ''' </summary>
    Public Function GetDataForRightDashboard(ByVal MhCode As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetDataForRightDashboard(MhCode)
    End Function

    ''' <summary>
    ''' cModule is a free string forwarded as given. No list of allowed module values is enforced
    ''' here.
    ''' </summary>
    Public Function GetMachineTypes(ByVal cModule As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetMachineTypes(cModule)
    End Function

    ''' <summary>
    ''' Note the order: equipment type code first, then MhCode.
    ''' </summary>
    Public Function GetDataForMachineType(ByVal EqTypeCode As String, ByVal MhCode As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetDataForMachineType(EqTypeCode, MhCode)
    End Function

    ''' <summary>
    ''' Takes only Type and returns a DataTable.
    ''' </summary>
    Public Function GetTimeForData(ByVal Type As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetTimeForData(Type)
    End Function

    ''' <summary>
    ''' dFDate is a required DateTime forwarded with MhCode and Type.
    ''' </summary>
    Public Function GetTopProcedures(ByVal MhCode As String, ByVal dFDate As DateTime, ByVal Type As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetTopProcedures(MhCode, dFDate, Type)
    End Function

    ''' <summary>
    ''' MhCode is typed Object here, unlike the String MhCode in the other dashboard methods, so any
    ''' value compiles. Conversion happens in the data layer.
    ''' </summary>
    Public Function GetProcedureCount(ByVal MhCode As Object, ByVal dFDate As DateTime, ByVal Type As String, ByVal PdCode As String, ByVal CostCnt As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetProcedureCount(MhCode, dFDate, Type, PdCode, CostCnt)
    End Function

#End Region

#Region "UnMark Arrival"
    ''' <summary>
    ''' Has no declared return type, so it returns Object. The whole RadiologyDTO is passed by
    ''' reference to the same object, not copied by this method.
    ''' </summary>
    Public Function UnMarkArrival(ByVal RadDto As RadiologyDTO)
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.UnMarkArrival(RadDto)
    End Function
#End Region

#Region "Save Update Result Lock"
    ''' <summary>
    ''' CanStatus is a single Char forwarded with the result keys and the user code. The meaning of
    ''' each character value is set in the data layer.
    ''' </summary>
    Public Function SaveUpdateResultLock(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String, ByVal UsCode As String, ByVal CanStatus As Char) As Boolean
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.SaveUpdateResultLock(PdCode, bmcSlno, BmcCnt, UsCode, CanStatus)
    End Function
#End Region

#Region "Check Result Blocked or Not"
    ''' <summary>
    ''' Returns a DataTable for the same three keys that CheckResultLock takes, whereas that method
    ''' returns a Boolean.
    ''' </summary>
    Public Function CheckResultBlockedOrNot(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.CheckResultBlockedOrNot(PdCode, bmcSlno, BmcCnt)
    End Function
#End Region

#Region "GetMedicinesForPatients"
    ''' <summary>
    ''' sFilter is required here, so callers must pass a string, even an empty one.
    ''' </summary>
    Public Function GetMedicinesForPatients(ByVal MhCode As String, ByVal DoCode As String, ByVal Ptno As String, ByVal sFilter As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetMedicinesForPatients(MhCode, DoCode, Ptno, sFilter)
    End Function

    ''' <summary>
    ''' Keyed by bmcslno alone, without a count or procedure code.
    ''' </summary>
    Public Function GetRadiologyMedicineDetails(ByVal bmcslno As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyMedicineDetails(bmcslno)
    End Function
#End Region

#Region "DeleteImage"
    ''' <summary>
    ''' Returns an Integer from the data layer. What the number counts or signals is decided there.
    ''' </summary>
    Public Function DeleteImage(ByVal ptno As String, ByVal bmcslno As String, ByVal pdcode As String, ByVal imageName As String) As Integer
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.DeleteImage(ptno, bmcslno, pdcode, imageName)
    End Function
#End Region

#Region "Insert Attachment"

    ''' <summary>
    ''' modulename defaults to "RD" and bmcslno to an empty string, matching the "RD" default used
    ''' by InsertAttachment.
    ''' </summary>
    Public Function GetUploadedData(ByVal ptno As String, ByVal pdcode As String, Optional ByVal modulename As String = "RD", Optional ByVal bmcslno As String = "") As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetUploadedData(ptno, pdcode, modulename, bmcslno)
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object. modulename defaults to "RD" when omitted.
    ''' </summary>
    Public Function InsertAttachment(ByVal RadAttachDto As RadiologyAttachmentDTO, Optional ByVal modulename As String = "RD")
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.InsertAttachment(RadAttachDto, modulename)
    End Function
#End Region

#Region "GetDoctorsListByType"
    ''' <summary>
    ''' An omitted SearchVal is forwarded as an empty string.
    ''' </summary>
    Public Function GetDoctorsListByType(ByVal DocType As String, ByVal HoCode As String, Optional ByVal SearchVal As String = "") As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetDoctorsListByType(DocType, HoCode, SearchVal)
    End Function
#End Region

    ''' <summary>
    ''' Takes a hospital code and a user code and returns the data layer's DataTable.
    ''' </summary>
    Public Function GetDrWiseViewStatus(ByVal HoCode As String, ByVal UsCode As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetDrWiseViewStatus(HoCode, UsCode)
    End Function

    ''' <summary>
    ''' Omitted dFromDate and dToDate arrive as Date.MinValue, and omitted sPdcode and ptno as empty
    ''' strings.
    ''' </summary>
    Public Function GetDataUsingBillNo(ByVal BmcSlno As String, ByVal BmcCnt As String, Optional ByVal sPdcode As String = "", Optional ByVal ptno As String = "", Optional ByVal dFromDate As Date = Nothing, Optional ByVal dToDate As Date = Nothing) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetDataUsingBillNo(BmcSlno, BmcCnt, sPdcode, ptno, dFromDate, dToDate)
    End Function

    ''' <summary>
    ''' AllData defaults to the character "N". Type is a Char, not a String.
    ''' </summary>
    Public Function GetMachines(ByVal Type As Char, ByVal Filter As String, ByVal PdCode As String, Optional ByVal AllData As Char = "N"c) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetMachines(Type, Filter, PdCode, AllData)
    End Function

#Region "Get Barcode Data For Radiology Result"
    ''' <summary>
    ''' Keyed by bill serial and count only, without a procedure code.
    ''' </summary>
    Public Function GetBarCodeDataForRadiology(ByVal BmcSlno As String, ByVal BmcCnt As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetBarCodeDataForRadiology(BmcSlno, BmcCnt)
    End Function
#End Region

#Region "UpdateResultReady"
    ''' <summary>
    ''' Has no declared return type, so it returns Object. Type defaults to "R". The doctor and
    ''' nurse are each passed as both a code and a name, which are forwarded independently without
    ''' any check that they match.
    ''' </summary>
    Public Function UpdateResultReady(ByVal BkSlno As String, ByVal BmcCnt As String, ByVal UsCode As String, ByVal doCode As String, ByVal docName As String, ByVal nurCode As String, ByVal nurName As String, Optional ByVal Type As String = "R")
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.UpdateResultReady(BkSlno, BmcCnt, UsCode, doCode, docName, nurCode, nurName, Type)
    End Function
#End Region

#Region "GetDoctorCodeByUserCode"
    ''' <summary>
    ''' UserCode has no declared type, so it is Object. It is forwarded as-is, and the String result
    ''' comes from the data layer.
    ''' </summary>
    Public Function GetDoctorCodeByUserCode(ByVal UserCode) As String
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetDoctorCodeByUserCode(UserCode)
    End Function
#End Region

#Region "Search IPD Patients"
    ''' <summary>
    ''' The whole Criteria object is forwarded, so every search condition it carries is applied, or
    ''' ignored, by the data layer.
    ''' </summary>
    Public Function SearchIPPatient(ByVal criteria As Criteria) As DataTable
        Dim oRadiologyDal As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDal.SearchIPPatient(criteria)
    End Function
#End Region

    ''' <summary>
    ''' Keyed by bill serial and count.
    ''' </summary>
    Public Function GetProcedureExamDetail(ByVal BmcSlNo As String, ByVal BmcCount As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetProcedureExamDetail(BmcSlNo, BmcCount)
    End Function

    ''' <summary>
    ''' CatCode and CounterCode default to empty strings. Type and Mode are required strings.
    ''' </summary>
    Public Function GetListOfPatients(ByVal AppDate As DateTime, ByVal MhCode As String, ByVal Type As String, ByVal Mode As String, Optional ByVal CatCode As String = "", Optional ByVal CounterCode As String = "") As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetListOfPatients(AppDate, MhCode, Type, Mode, CatCode, CounterCode)
    End Function

    ''' <summary>
    ''' An omitted sWorkList is forwarded as an empty string.
    ''' </summary>
    Public Function GetProcedureCategory(ByVal Type As String, Optional ByVal sWorkList As String = "") As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetProcedureCategory(Type, sWorkList)
    End Function

#Region "Save UserRadiologist Marking"
    ''' <summary>
    ''' sDoctorCodes is a single string passed with a separate default doctor code. Any splitting of
    ''' several codes happens in the data layer.
    ''' </summary>
    Public Function SaveUsersRadiologistMarking(ByVal sUserCode As String, ByVal sDoctorCodes As String, ByVal sDefaultDo_Code As String, ByVal MhCode As String) As Boolean
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.SaveUsersRadiologistMarking(sUserCode, sDoctorCodes, sDefaultDo_Code, MhCode)
    End Function

    ''' <summary>
    ''' MHCode and sFilter default to empty strings.
    ''' </summary>
    Public Function GetMarkedRadiologists(ByVal sUserCode As String, Optional ByVal MHCode As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetMarkedRadiologists(sUserCode, MHCode, sFilter)
    End Function
#End Region

#Region "Get Counters Of User"
    ''' <summary>
    ''' ModuleName comes first here, before MhCode and UserCode.
    ''' </summary>
    Public Function GetCountersOfUser(ByVal ModuleName As String, ByVal MhCode As String, ByVal UserCode As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetCountersOfUser(ModuleName, MhCode, UserCode)
    End Function
#End Region

#Region "Queue Management"
    ''' <summary>
    ''' Takes the same EqCode that TV_SavePatient takes, together with MhCode.
    ''' </summary>
    Public Function GetRoom(ByVal MhCode As String, ByVal EqCode As String) As DataTable

        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetRoom(MhCode, EqCode)
    End Function

    ''' <summary>
    ''' tokenno defaults to 0 when omitted and is forwarded with the patient, equipment and room
    ''' values.
    ''' </summary>
    Public Function TV_SavePatient(ByVal ptid As String, ByVal EqCode As String, ByVal RoomId As String, Optional ByVal tokenno As Integer = 0) As Boolean

        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.TV_SavePatient(ptid, EqCode, RoomId, tokenno)
    End Function
#End Region

#Region "GetRadiologyProcedures"
    ''' <summary>
    ''' _Filter is required here, unlike the optional filters elsewhere.
    ''' </summary>
    Public Function GetRadiologyProcedures(ByVal Mh_Code As String, ByVal _Filter As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyProcedures(Mh_Code, _Filter)
    End Function
#End Region

#Region "GetRadiologyProgroup"
    ''' <summary>
    ''' _Filter is required, as in GetRadiologyProcedures.
    ''' </summary>
    Public Function GetRadiologyProgroup(ByVal Mh_Code As String, ByVal _Filter As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyProgroup(Mh_Code, _Filter)
    End Function
#End Region
#Region "Get Mapped Equipments"
    ''' <summary>
    ''' Keyed by pd_code alone.
    ''' </summary>
    Public Function getmappedequipments(ByVal pd_code As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.getmappedequipments(pd_code)
    End Function
#End Region


#Region "GetResultEntryDetailsforBarcode"
    ''' <summary>
    ''' mode defaults to an empty string. The date range is required.
    ''' </summary>
    Public Function GetResultEntryDetailsforBarcode(ByVal Ou_Code As String, ByVal FrmDate As Date, ByVal ToDate As Date, Optional ByVal _Filter As String = "", Optional ByVal mode As String = "") As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetResultEntryDetailsforBarcode(Ou_Code, FrmDate, ToDate, _Filter, mode)
    End Function

#End Region

#Region "Get Pending Request Details"
    ''' <summary>
    ''' dFrom and dTo are declared without ByVal, which VB treats as ByVal. When omitted they arrive
    ''' as Date.MinValue.
    ''' </summary>
    Public Function GetPendingRequestDetails(ByVal ouCode As String, Optional dFrom As Date = Nothing, Optional dTo As Date = Nothing, Optional ByVal sPcCode As String = "", Optional ByVal sType As String = "") As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetPendingRequestDetails(ouCode, dFrom, dTo, sPcCode, sType)
    End Function
#End Region

#Region "Save Cancel Order Acceptance"
    ''' <summary>
    ''' Has no declared return type, so it returns Object. It takes the same DTO list type as
    ''' SaveCancelResult but calls a different data-layer method.
    ''' </summary>
    Public Function SaveCancelOrderAcceptance(ByVal LstCancelData As List(Of RadiologyResultCancelDTO))
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.SaveCancelOrderAcceptance(LstCancelData)
    End Function
#End Region

#Region "Update Request Details"
    ''' <summary>
    ''' Has no declared return type, so it returns Object. Both lists are forwarded together in a
    ''' single call.
    ''' </summary>
    Public Function UpdateRequestDetails(ByVal BillDetailsMast As List(Of PendingDetailsDto), ByVal BillRemarksMast As List(Of ChecklistRemarks))

        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.UpdateRequestDetails(BillDetailsMast, BillRemarksMast)
    End Function

#End Region

#Region "Assign Study"
    ''' <summary>
    ''' Returns one Boolean for the whole list, keyed by the doctor code and the bill serial, count
    ''' and procedure code.
    ''' </summary>
    Public Function AssignStudy(ByVal _AssignDtolist As List(Of AssignStudy), ByVal DoCode As String, ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.AssignStudy(_AssignDtolist, DoCode, bmcslno, bmccnt, pdcode)
    End Function

    ''' <summary>
    ''' Takes the same RadiologyOrderAcceptanceDTO list type as UpdateOrderAcceptance, but without
    ''' the delivery number or the year and hospital keys.
    ''' </summary>
    Public Function UpdateStudyStatus(ByVal orderList As List(Of RadiologyOrderAcceptanceDTO)) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.UpdateStudyStatus(orderList)
    End Function

    ''' <summary>
    ''' Takes the same four keys, in the same order, as GetScanResultDoctors.
    ''' </summary>
    Public Function GetAssignStudy(ByVal bmcslno As String, ByVal bmcCnt As String, ByVal pdcode As String, ByVal docode As String) As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetAssignStudy(bmcslno, bmcCnt, pdcode, docode)
    End Function
#End Region

#Region "Save Radiology Result Entry Details"
    ''' <summary>
    ''' Returns a String from the data layer, unlike SaveResultEntry, which returns the DTO.
    ''' </summary>
    Public Function SaveScanResultEntry(ByVal _RadDTO As RadiologyResultMainDTO, ByVal sAssignedDoctors As String) As String
        ' sAssignedDoctors is required here, whereas SaveResultEntry treats it as optional.
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.SaveScanResultEntry(_RadDTO, sAssignedDoctors)
    End Function

    ''' <summary>
    ''' Uses the same four-key argument list as GetAssignStudy.
    ''' </summary>
    Public Function GetScanResultDoctors(ByVal bmcslno As String, ByVal bmcCnt As String, ByVal pdcode As String, ByVal docode As String) As DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetScanResultDoctors(bmcslno, bmcCnt, pdcode, docode)

    End Function

#End Region

#Region "Get Result Entry Details For Linking"
    ''' <summary>
    ''' FrmDate is a single required date, not a range.
    ''' </summary>
    Public Function GetResultEntryDetailsForLinking(ByVal ptno As String, ByVal Ou_Code As String, ByVal FrmDate As Date, ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal pdCode As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetResultEntryDetailsForLinking(ptno, Ou_Code, FrmDate, bmcSlno, bmcCnt, pdCode)
    End Function

#End Region

#Region "GetSavedLinkingDetails"
    ''' <summary>
    ''' Keyed by bill serial, count and procedure code.
    ''' </summary>
    Public Function GetSavedLinkingDetails(ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal pdCode As String) As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetSavedLinkingDetails(bmcSlno, bmcCnt, pdCode)
    End Function

#End Region
#Region "tag Dr/Nur"
    ''' <summary>
    ''' tagname is forwarded with the list of AddSubTag entries, and a single Boolean is returned
    ''' for the list.
    ''' </summary>
    Public Function saveTagRadiology(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal tagname As String, ByVal RadiologistDetailsMast As List(Of AddSubTag)) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.saveTagRadiology(bmcslno, bmccnt, pdcode, tagname, RadiologistDetailsMast)
    End Function

    ''' <summary>
    ''' When omitted, the bill keys are empty strings and sSearch is "N". tagname is the only
    ''' required argument.
    ''' </summary>
    Public Function GetTagRadiology(ByVal tagname As String, Optional ByVal bmcslno As String = "", Optional ByVal bmccnt As String = "", Optional ByVal pdcode As String = "", Optional ByVal sSearch As String = "N") As System.Data.DataTable
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.GetTagRadiology(tagname, bmcslno, bmccnt, pdcode, sSearch)
    End Function
    ''' <summary>
    ''' Deletes by the Long key alone and returns the data layer's Boolean.
    ''' </summary>
    Public Function DeleteTagRadiology(ByVal trslno As Long) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.DeleteTagRadiology(trslno)
    End Function
#End Region

#Region "CheckedResultLock"
    ''' <summary>
    ''' Returns a Boolean for the same three keys that CheckResultBlockedOrNot uses.
    ''' </summary>
    Public Function CheckResultLock(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String) As Boolean
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.CheckResultLock(PdCode, bmcSlno, BmcCnt)
    End Function
#End Region

#Region "GetEditedVersion"
    ''' <summary>
    ''' An omitted LogDate arrives as Date.MinValue.
    ''' </summary>
    Public Function GetEditedVersion(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String, ByVal pt_no As String, Optional ByVal LogDate As Date = Nothing) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetEditedVersion(PdCode, bmcSlno, BmcCnt, pt_no, LogDate)

    End Function

#End Region


#Region "CheckedResultVerifiedOrNot"
    ''' <summary>
    ''' Returns a DataTable, not a Boolean, so callers decide from its contents whether the result
    ''' is verified.
    ''' </summary>
    Public Function CheckResultVerfied(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.CheckResultVerfied(PdCode, bmcSlno, BmcCnt)
    End Function
#End Region

#Region "GetRadiology Priority"
    ''' <summary>
    ''' Uses the same three keys as the lock checks, in the order PdCode, bmcSlno, BmcCnt.
    ''' </summary>
    Public Function GetRadiologyPriority(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String) As DataTable
        Dim oRadiologyDAL As RadiologyDAL = New RadiologyDAL()
        Return oRadiologyDAL.GetRadiologyPriority(PdCode, bmcSlno, BmcCnt)
    End Function

    ''' <summary>
    ''' The key order here is bmcslno, bmccnt, pdcode, which differs from GetRadiologyPriority.
    ''' sPriority is forwarded as a string.
    ''' </summary>
    Public Function savePriorityRadiology(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal sPriority As String) As Boolean
        Dim oRadiologyDAL As New RadiologyDAL()
        Return oRadiologyDAL.savePriorityRadiology(bmcslno, bmccnt, pdcode, sPriority)
    End Function
#End Region

End Class
