' Exposes outpatient billing operations as a thin layer over the data access class OPBillDAL.
' Every public function except SaveRefundEntry builds a new OPBillDAL and returns whatever the
' matching DAL method returns, passing its own arguments on in the same order. SaveRefundEntry
' instead calls BillingDAL and turns that call's string result into a Boolean. The class has no
' fields, so nothing is carried from one call to the next, and no call order is enforced here. Any
' such rule, along with all validation, querying and saving, lives in the DAL classes.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
''' <summary>
''' Creating an instance allocates only the object itself, because each method makes its own DAL
''' object when it is called. One instance can therefore serve any number of calls.
''' </summary>
Public Class OPBillBLL

    ''' <summary>
    ''' The DataTable comes straight from OPBillDAL.GetDate, with no caching or conversion here.
    ''' Every call goes to the DAL again.
    ''' </summary>
    Public Function GetDate() As DataTable
        Dim objDal As New OPBillDAL
        Return objDal.GetDate
    End Function

    ''' <summary>
    ''' Empty parameterless constructor. The class has no state to set up.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' When vscslno is omitted, the DAL still receives its declared default. How a missing vscslno
    ''' is handled is therefore decided by the DAL, not by this layer.
    ''' </summary>
    Public Function FillVisitdetails(ByVal ptno As String, ByVal hocode As String, Optional ByVal vscslno As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.FillVisitdetails(ptno, hocode, vscslno)
    End Function

    ''' <summary>
    ''' Both keys go to the DAL in the order received. Since both are strings, swapping them would
    ''' compile but send each value into the wrong parameter.
    ''' </summary>
    Public Function Gettopupcust(ByVal copayinsslno As String, ByVal hocode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.Gettopupcust(copayinsslno, hocode)
    End Function

    ''' <summary>
    ''' All three parameters are strings and are passed positionally. The order ptno, docode,
    ''' vscslno must be kept, because the compiler cannot catch a swap.
    ''' </summary>
    Public Function FillApprvlpenddetails(ByVal ptno As String, ByVal docode As String, ByVal vscslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.FillApprvlpenddetails(ptno, docode, vscslno)
    End Function

    ''' <summary>
    ''' Returns a single String rather than a table, exactly as the DAL produces it.
    ''' </summary>
    Public Function GetScheme(ByVal sccode As String) As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetScheme(sccode)
    End Function

    ''' <summary>
    ''' The Dim and the Return are separated only by a blank line. The result is still just the
    ''' DAL's DataTable for the given vscslno.
    ''' </summary>
    Public Function GetdoctorList(ByVal vscslno As String) As DataTable
        Dim objDAL As New OPBillDAL

        Return objDAL.GetdoctorList(vscslno)
    End Function

    ''' <summary>
    ''' Lookup by docode that returns one String. No trimming or null handling is done here.
    ''' </summary>
    Public Function GetDocname(ByVal docode As String) As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetDocname(docode)
    End Function

    ''' <summary>
    ''' The five string arguments must stay in the order vscslno, ptno, docode, opcslno, mode. A
    ''' swap compiles but sends each value into the wrong DAL parameter. The Lab, Pharmacy and
    ''' Surgery variants below use this same signature.
    ''' </summary>
    Public Function GetOPBillMast(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String, ByVal opcslno As String, ByVal mode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetOPBillMast(vscslno, ptno, docode, opcslno, mode)
    End Function

    ''' <summary>
    ''' Same five-string signature and order as GetOPBillMast, but it calls the DAL's
    ''' GetLabBillMast.
    ''' </summary>
    Public Function GetLabBillMast(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String, ByVal opcslno As String, ByVal mode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetLabBillMast(vscslno, ptno, docode, opcslno, mode)
    End Function

    ''' <summary>
    ''' Same five-string signature and order as GetOPBillMast, but it calls the DAL's
    ''' GetPharmacyBillMast.
    ''' </summary>
    Public Function GetPharmacyBillMast(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String, ByVal opcslno As String, ByVal mode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetPharmacyBillMast(vscslno, ptno, docode, opcslno, mode)
    End Function

    ''' <summary>
    ''' Same five-string signature and order as GetOPBillMast, but it calls the DAL's
    ''' GetSurgeryBillMast.
    ''' </summary>
    Public Function GetSurgeryBillMast(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String, ByVal opcslno As String, ByVal mode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetSurgeryBillMast(vscslno, ptno, docode, opcslno, mode)
    End Function

    ''' <summary>
    ''' Keyed only by srslno. GetSurgeryBillOthr below takes the same single key.
    ''' </summary>
    Public Function GetSurgeryBillDetl(ByVal srslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetSurgeryBillDetl(srslno)
    End Function

    Public Function GetSurgeryBillOthr(ByVal srslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetSurgeryBillOthr(srslno)
    End Function

    ''' <summary>
    ''' The amount comes back as a String, not a number. A caller doing arithmetic must convert it
    ''' and handle whatever text the DAL returns.
    ''' </summary>
    Public Function GetDueAmount(ByVal ptno As String, ByVal hocode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetDueAmount(ptno, hocode)
    End Function

    Public Function GetRecieptDetail(ByVal rpcslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRecieptDetail(rpcslno)
    End Function

    ''' <summary>
    ''' Lab and general details are keyed by bmcslno, the same key that GetPharmacyDetails uses
    ''' below.
    ''' </summary>
    Public Function GetLabAndGenDetails(ByVal bmcslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetLabAndGenDetails(bmcslno)
    End Function

    Public Function GetPharmacyDetails(ByVal bmcslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetPharmacyDetails(bmcslno)
    End Function

    Public Function GetOPNO(ByVal blcode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetOPNO(blcode)
    End Function

    ''' <summary>
    ''' Two optional arguments are always forwarded. For example, a call with only the four serial
    ''' numbers passes insSlno at its declared default and opcSlno as "N", so the DAL always
    ''' receives six values.
    ''' </summary>
    Public Function GetConsolidatedBill(ByVal receiptslno As String, ByVal labslno As String, ByVal pharmslno As String, ByVal surgslno As String, Optional ByVal insSlno As String = "", Optional ByVal opcSlno As String = "N") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetConsolidatedBill(receiptslno, labslno, pharmslno, surgslno, insSlno, opcSlno)
    End Function

    ''' <summary>
    ''' The Sql argument goes to the DAL untouched. This layer neither builds nor inspects it, so
    ''' its contents are decided entirely by the caller. The other Sql-taking lookups in this class
    ''' behave the same way.
    ''' </summary>
    Public Function GetDoctor(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetDoctor(Sql)
    End Function

    Public Function GetCustomer(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetCustomer(Sql)
    End Function

    ''' <summary>
    ''' Date parameters declared Optional with Nothing take the value Date.MinValue in Visual Basic.
    ''' For example, calling GetAdvance(ptno, mhcode, sFrom) passes Date.MinValue for both dtFrom
    ''' and ApproxStartDate, along with allAdvance False. The DAL receives those exact values, not a
    ''' missing argument.
    ''' </summary>
    Public Function GetAdvance(ByVal ptno As String, ByVal mhcode As String, ByVal sFrom As String, Optional ByVal opcslno As String = "", Optional ByVal dtFrom As Date = Nothing, Optional ByVal ipNo As String = "", Optional ByVal allAdvance As Boolean = False, Optional ByVal ApproxStartDate As Date = Nothing) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetAdvance(ptno, mhcode, sFrom, opcslno, dtFrom, ipNo, allAdvance, ApproxStartDate)
    End Function

    ''' <summary>
    ''' Returns an Integer as produced by the DAL. No range check is done here.
    ''' </summary>
    Public Function GetHON_FMONTH() As Integer
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetHON_FMONTH
    End Function

    ''' <summary>
    ''' The DAL generates and returns the serial as a String. This layer neither reserves nor caches
    ''' it, so two calls can each reach the DAL separately.
    ''' </summary>
    Public Function GetOPCSlNo(ByVal finyear As String, ByVal HoCode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetOPCSlNo(finyear, HoCode)
    End Function

    ''' <summary>
    ''' The list is a reference type passed ByVal, so the DAL receives the caller's own list object.
    ''' Any change the DAL makes to the list or its items is visible to the caller afterwards. The
    ''' three optional strings are forwarded at their declared defaults when omitted.
    ''' </summary>
    Public Function SaveOPConsoleBill(ByVal ConsoleDtlsList As List(Of OPConsoleDetlsDto), ByVal _ApplogDTO As ApplogDto, ByVal ipReceipt As Double, Optional ByVal mode As String = "", Optional ByVal partpay As String = "", Optional ByVal surgbill As String = "") As Boolean
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.SaveOPConsoleBill(ConsoleDtlsList, _ApplogDTO, ipReceipt, mode, partpay, surgbill)
    End Function

    ''' <summary>
    ''' msg is ByRef here and is passed directly to the DAL call. The caller's variable, not a local
    ''' copy, is what the DAL receives. The String result is returned separately from msg.
    ''' </summary>
    Public Function DeleteOPConsoleBill(ByVal opcslno As String, ByVal _ApplogDTO As ApplogDto, ByRef msg As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.DeleteOPConsoleBill(opcslno, _ApplogDTO, msg)
    End Function

    Public Function GetLabOutlet(ByVal mhcode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetLabOutlet(mhcode)
    End Function

    ''' <summary>
    ''' Takes a counter code, unlike GetLabOutlet above, which takes mhcode.
    ''' </summary>
    Public Function GetPharmacyOutlet(ByVal countercode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetPharmacyOutlet(countercode)
    End Function

    ''' <summary>
    ''' Both arguments are strings and must stay in the order docode, vscsluniqno.
    ''' </summary>
    Public Function GetVisitCompletion(ByVal docode As String, ByVal vscsluniqno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetVisitCompletion(docode, vscsluniqno)
    End Function

    ''' <summary>
    ''' The caller's list object is handed to the DAL as is, and mode falls back to its declared
    ''' default. The Boolean is the DAL's own result.
    ''' </summary>
    Public Function UpdateVisitCompletion(ByVal VisitList As List(Of OPBillDto), Optional ByVal mode As String = "") As Boolean
        Dim ObjDal As New OPBillDAL
        Return ObjDal.UpdateVisitCompletion(VisitList, mode)
    End Function

    ''' <summary>
    ''' Filter is forwarded unchanged. Its format is whatever the DAL expects.
    ''' </summary>
    Public Function GetOPBill(ByVal Filter As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetOPBill(Filter)
    End Function

    Public Function LoadOPBillInfo(ByVal vscslno As String, ByVal opno As String, Optional ByVal finyr As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.LoadOPBillInfo(vscslno, opno, finyr)
    End Function

    Public Function LoadOPConsoleDoctor(ByVal slnocash As String, ByVal slnocredit As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.LoadOPConsoleDoctor(slnocash, slnocredit)
    End Function

    ''' <summary>
    ''' InsertBlockForEditing, DeleteBlockForEditing and SelectBlockListForEditing each create a
    ''' separate DAL. The only link between an insert and a later delete or select is the data the
    ''' caller passes in Blockitem or trcpkslno.
    ''' </summary>
    Public Function InsertBlockForEditing(ByVal Blockitem As OPBillDto, Optional ByVal mode As String = "") As Boolean
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.InsertBlockForEditing(Blockitem, mode)
    End Function

    Public Function DeleteBlockForEditing(ByVal Blockitem As OPBillDto, Optional ByVal mode As String = "") As Boolean
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.DeleteBlockForEditing(Blockitem, mode)
    End Function

    Public Function SelectBlockListForEditing(ByVal trcpkslno As String, Optional ByVal mode As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.SelectBlockListForEditing(trcpkslno, mode)
    End Function

    ''' <summary>
    ''' GetConsoleBillMast, GetConsoleBillDetail and GetConsoleAdvance all take just opcslno. Each
    ''' makes its own DAL call, so reading all three means three independent DAL round trips.
    ''' </summary>
    Public Function GetConsoleBillMast(ByVal opcslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetConsoleBillMast(opcslno)
    End Function

    Public Function GetConsoleBillDetail(ByVal opcslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetConsoleBillDetail(opcslno)
    End Function

    Public Function GetConsoleAdvance(ByVal opcslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetConsoleAdvance(opcslno)
    End Function

    ''' <summary>
    ''' First of two GetOPDayClose overloads. This one takes three strings plus a DateTime. A call
    ''' with exactly three string arguments resolves to the overload further down instead.
    ''' </summary>
    Public Function GetOPDayClose(ByVal opcslno As String, ByVal cncode As String, ByVal sUscode As String, ByVal dBillDate As DateTime) As Integer
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetOPDayClose(opcslno, cncode, sUscode, dBillDate)
    End Function

    ''' <summary>
    ''' Both arguments are strings and must stay in the order vscslno, docode.
    ''' </summary>
    Public Function GetOPNCOUNT(ByVal vscslno As String, ByVal docode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetOPNCOUNT(vscslno, docode)
    End Function

    ''' <summary>
    ''' docNameInVisitOnly defaults to "N", so an omitted argument reaches the DAL as "N".
    ''' </summary>
    Public Function GetConsolidatedPrint(ByVal opcslno As String, Optional ByVal docNameInVisitOnly As String = "N") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetConsolidatedPrint(opcslno, docNameInVisitOnly)
    End Function

    ''' <summary>
    ''' Takes vscslno and doCode, while GetConsolidatedPrint above takes opcslno. The two prints are
    ''' keyed differently.
    ''' </summary>
    Public Function GetConsolidatedApproximatePrint(ByVal vscslno As String, ByVal doCode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetConsolidatedApproximatePrint(vscslno, doCode)
    End Function

    Public Function GetRefundBillDetail(ByVal vscslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRefundBillDetail(vscslno)
    End Function

    ''' <summary>
    ''' flag falls back to its declared default when omitted. GetApproximateConsolidatedPrintPatient
    ''' below follows the same pattern.
    ''' </summary>
    Public Function GetConsolidatedPrintPatient(ByVal opcslno As String, Optional ByVal flag As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetConsolidatedPrintPatient(opcslno, flag)
    End Function

    Public Function GetApproximateConsolidatedPrintPatient(ByVal opcslno As String, Optional ByVal flag As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetApproximateConsolidatedPrintPatient(opcslno, flag)
    End Function

    ''' <summary>
    ''' Three strings go to the DAL in the order blcode, ptype, mhcode. The result is a String.
    ''' </summary>
    Public Function GetRPNo(ByVal blcode As String, ByVal ptype As String, ByVal mhcode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPNo(blcode, ptype, mhcode)
    End Function

    ''' <summary>
    ''' Like GetDoctor, this forwards a caller-supplied Sql string. The same applies to the other
    ''' GetRP lookups and GetVisaStat, GetCOR and the encounter-type lookups that follow.
    ''' </summary>
    Public Function GetRPDoctor(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPDoctor(Sql)
    End Function

    Public Function GetRPCustomer(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPCustomer(Sql)
    End Function

    ''' <summary>
    ''' Orderby is an extra optional string, forwarded at its declared default when omitted.
    ''' </summary>
    Public Function GetRPSalutation(ByVal Sql As String, Optional ByVal Orderby As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPSalutation(Sql, Orderby)
    End Function

    Public Function GetRPPattype(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPPattype(Sql)
    End Function

    Public Function GetRPDiscountAuthority(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPDiscountAuthority(Sql)
    End Function

    Public Function GetVisaStat(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetVisaStat(Sql)
    End Function

    Public Function GetCOR(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetCOR(Sql)
    End Function

    Public Function GetEnctrtype(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetEnctrtype(Sql)
    End Function

    Public Function GetEnctrStrtType(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetEnctrStrtType(Sql)
    End Function

    Public Function GetRPDiscountCategory(ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPDiscountCategory(Sql)
    End Function

    ''' <summary>
    ''' visitdate is a Date here, whereas GetRPVisitDetail further down takes visitdate as a String.
    ''' Callers must supply the type each signature asks for.
    ''' </summary>
    Public Function GetRPInsslno(ByVal visitdate As Date, ByVal ptno As String, ByVal mhcode As String, Optional ByVal vscSlno As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPInsslno(visitdate, ptno, mhcode, vscSlno)
    End Function

    ''' <summary>
    ''' The DAL receives sccode, mhcode, oucode and Sql in that order. All four are strings, so the
    ''' order is not checked by the compiler.
    ''' </summary>
    Public Function GetRPProcedure(ByVal sccode As String, ByVal mhcode As String, ByVal oucode As String, ByVal Sql As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPProcedure(sccode, mhcode, oucode, Sql)
    End Function

    ''' <summary>
    ''' GetRPPatient and GetRPBlockPatient both take only ptno but call different DAL methods.
    ''' </summary>
    Public Function GetRPPatient(ByVal ptno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPPatient(ptno)
    End Function

    Public Function GetRPBlockPatient(ByVal ptno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPBlockPatient(ptno)
    End Function

    ''' <summary>
    ''' Same signature as GetOPCSlNo (finyear, HoCode) but calls the DAL's GetRPSlNo, which returns
    ''' its own serial.
    ''' </summary>
    Public Function GetRPSlNo(ByVal finyear As String, ByVal HoCode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPSlNo(finyear, HoCode)
    End Function

    Public Function GetRPCoPayDeductPercg(ByVal insslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPCoPayDeductPercg(insslno)
    End Function

    ''' <summary>
    ''' Returns the DAL's String result. _ListAdvance defaults to Nothing and is passed on as
    ''' Nothing when omitted. The header DTO and the detail list are passed by reference type, so
    ''' DAL changes to them are visible to the caller.
    ''' </summary>
    Public Function SaveOPBill(ByVal OPBillingsDTO As OPBillingsDTO, ByVal OPBillingsDetailsList As List(Of OPBillingsDetailsDto), ByVal _ApplogDTO As ApplogDto, ByVal setFlag As String, Optional ByVal mode As String = "", Optional ByVal sFrom As String = "", Optional ByVal opcSlno As String = "", Optional ByVal _ListAdvance As List(Of BillingDto) = Nothing) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.SaveOPBill(OPBillingsDTO, OPBillingsDetailsList, _ApplogDTO, setFlag, mode, sFrom, opcSlno, _ListAdvance)
    End Function

    ''' <summary>
    ''' opcSlno is optional and falls back to its declared default.
    ''' </summary>
    Public Function GetRPLoadOPBill(ByVal rpcslno As String, Optional ByVal opcSlno As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPLoadOPBill(rpcslno, opcSlno)
    End Function

    ''' <summary>
    ''' visitdate is a String here, unlike the Date taken by GetRPInsslno. Any date formatting is
    ''' left to the caller and the DAL.
    ''' </summary>
    Public Function GetRPVisitDetail(ByVal visitdate As String, ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRPVisitDetail(visitdate, ptno, mhcode)
    End Function

    Public Function CheckDoctorMessage(ByVal docode As String, ByVal vscslno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.CheckDoctorMessage(docode, vscslno)
    End Function

    ''' <summary>
    ''' TaxRequired defaults to True. A caller that omits it therefore asks the DAL for the
    ''' tax-required path.
    ''' </summary>
    Public Function DirectBill(ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, Optional ByVal TaxRequired As Boolean = True) As Boolean
        Dim objDAL As New OPBillDAL
        Return objDAL.DirectBill(ptno, docode, mhcode, TaxRequired)
    End Function

    ''' <summary>
    ''' Returns an Integer as produced by the DAL.
    ''' </summary>
    Public Function GetReundedAmount(ByVal opcslno As String) As Integer
        Dim objDAL As New OPBillDAL
        Return objDAL.GetReundedAmount(opcslno)
    End Function

    ''' <summary>
    ''' sDoctors is one string for however many doctors the caller means. Ptno and Ptname are
    ''' optional and fall back to their declared defaults.
    ''' </summary>
    Public Function GetAppointmentDetails(ByVal Hospital As String, ByVal sDoctors As String, ByVal dFromDate As Date, ByVal dTodate As Date, Optional ByVal Ptno As String = "", Optional ByVal Ptname As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetAppointmentDetails(Hospital, sDoctors, dFromDate, dTodate, Ptno, Ptname)
    End Function

    ''' <summary>
    ''' UserCode is optional. The from and to dates are passed as Date values without any range
    ''' check here.
    ''' </summary>
    Public Function GetOutPatientList(ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal UserCode As String = "") As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetOutPatientList(DoCode, FromDate, ToDate, UserCode)
    End Function

    ''' <summary>
    ''' The dashboard table comes straight from the DAL for the given hospital and date range.
    ''' </summary>
    Public Function getDashboard(ByVal Hospital As String, ByVal dFromDate As Date, ByVal dTodate As Date) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.getDashboard(Hospital, dFromDate, dTodate)
    End Function

    Public Function GetPatientList(ByVal Hospital As String, ByVal dFromDate As Date, ByVal dTodate As Date) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetPatientList(Hospital, dFromDate, dTodate)
    End Function

    Public Function GetInsuranceList(ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetInsuranceList(ptno, mhcode)
    End Function

    ''' <summary>
    ''' Six strings in the order ptno, mhcode, vscslno, sccode, docode, insslno. ReloadInsurance
    ''' further down has the identical signature and order.
    ''' </summary>
    Public Function ChangeInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal vscslno As String, ByVal sccode As String, ByVal docode As String, ByVal insslno As String) As Boolean
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.ChangeInsurance(ptno, mhcode, vscslno, sccode, docode, insslno)
    End Function

    Public Function CheckInsDate(ByVal insslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.CheckInsDate(insslno)
    End Function

    ''' <summary>
    ''' Filter is forwarded unchanged, as in GetOPBill.
    ''' </summary>
    Public Function GetEmployee(ByVal Filter As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetEmployee(Filter)
    End Function

    Public Function GetEmployeeDetails(ByVal empcode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetEmployeeDetails(empcode)
    End Function

    ''' <summary>
    ''' GetPrintCount and UpdateBillForPrint take the same pair, opcslno and sPrint. Each makes its
    ''' own DAL call, so a read followed by an update here is two separate DAL calls.
    ''' </summary>
    Public Function GetPrintCount(ByVal opcslno As String, ByVal sPrint As String) As Integer
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetPrintCount(opcslno, sPrint)
    End Function

    Public Function UpdateBillForPrint(ByVal opcslno As String, ByVal sPrint As String) As Boolean
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.UpdateBillForPrint(opcslno, sPrint)
    End Function

    ''' <summary>
    ''' bmddate is a String, not a Date, so its format is whatever the caller supplies. All five
    ''' strings must stay in the order shown.
    ''' </summary>
    Public Function GetBillDetail(ByVal bmno As String, ByVal bmddate As String, ByVal oucode As String, ByVal cncode As String, ByVal bmccacr As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetBillDetail(bmno, bmddate, oucode, cncode, bmccacr)
    End Function

    Public Function GetRefundDate(ByVal bccode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRefundDate(bccode)
    End Function

    ''' <summary>
    ''' Three strings in the order bmcacr, cncode, blcbillno. The result is a String.
    ''' </summary>
    Public Function GetLabRefundNo(ByVal bmcacr As String, ByVal cncode As String, ByVal blcbillno As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetLabRefundNo(bmcacr, cncode, blcbillno)
    End Function

    Public Function GetRefundDueAmount(ByVal ptno As String, ByVal mhcode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetRefundDueAmount(ptno, mhcode)
    End Function

    Public Function GetLabRefundSlNo(ByVal finyear As String, ByVal mhcode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetLabRefundSlNo(finyear, mhcode)
    End Function

    ''' <summary>
    ''' GetBillItem and GetBillItemscoll share the signature (bmcslno, oucode) but call different
    ''' DAL methods.
    ''' </summary>
    Public Function GetBillItem(ByVal bmcslno As String, ByVal oucode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetBillItem(bmcslno, oucode)
    End Function

    Public Function GetBillItemscoll(ByVal bmcslno As String, ByVal oucode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetBillItemscoll(bmcslno, oucode)
    End Function

    Public Function GetBCCode(ByVal oucode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetBCCode(oucode)
    End Function

    ''' <summary>
    ''' The only method that uses BillingDAL. Its String result is compared with the empty string to
    ''' produce the Boolean: any other text gives True. Visual Basic's string &lt;&gt; treats
    ''' Nothing as equal to the empty string, so a Nothing result also gives False.
    ''' </summary>
    Public Function SaveRefundEntry(ByVal LabRefundDto As LabRefundDto, ByVal LabRefundDetl As List(Of LabRefundDto), ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim ObjDAL As New BillingDAL
        Return ObjDAL.SaveRefundEntry(LabRefundDto, LabRefundDetl, _ApplogDTO, mode) <> ""
    End Function

    Public Function SearchLabRefund(ByVal Filter As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.SearchLabRefund(Filter)
    End Function

    Public Function LoadPatientDetails(ByVal rfslno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.LoadPatientDetails(rfslno)
    End Function

    Public Function LoadRefundProcedureDetails(ByVal rfslno As String, ByVal oucode As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.LoadRefundProcedureDetails(rfslno, oucode)
    End Function

    Public Function FindConsoleBillGeneration(ByVal ptno As String, ByVal vsddate As String, ByVal vscmhcode As String) As String
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.FindConsoleBillGeneration(ptno, vsddate, vscmhcode)
    End Function

    ''' <summary>
    ''' Second GetOPDayClose overload, chosen for exactly three string arguments. It calls the DAL's
    ''' three-argument GetOPDayClose, not the four-argument DateTime version used above.
    ''' </summary>
    Public Function GetOPDayClose(ByVal rfcslno As String, ByVal cncode As String, ByVal oucode As String) As Integer
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetOPDayClose(rfcslno, cncode, oucode)
    End Function

    Public Function PrintRefundBalncItem(ByVal bmcslno As String) As DataTable
        Dim objDal As New OPBillDAL
        Return objDal.PrintRefundBalncItem(bmcslno)
    End Function

    ''' <summary>
    ''' Takes the receipt, lab and pharmacy serials but no surgery serial, unlike
    ''' GetConsolidatedBill.
    ''' </summary>
    Public Function GetSingleconsoledetail(ByVal receiptslno As String, ByVal labslno As String, ByVal pharmslno As String) As DataTable
        Dim objDal As New OPBillDAL
        Return objDal.GetSingleconsoledetail(receiptslno, labslno, pharmslno)
    End Function

    Public Function GetLoadbillsummary(ByVal opcslno As String) As DataTable
        Dim objDal As New OPBillDAL
        Return objDal.GetLoadbillsummary(opcslno)
    End Function

    ''' <summary>
    ''' Takes no arguments, so whatever selects the staff credit customers is decided entirely
    ''' inside the DAL.
    ''' </summary>
    Public Function GetStaffcreditcustomer() As DataTable
        Dim objDal As New OPBillDAL
        Return objDal.GetStaffcreditcustomer
    End Function

    ''' <summary>
    ''' Assigning to the function name sets the return value just as Return does. If the DAL call
    ''' throws, nothing is assigned and the exception reaches the caller. The methods that use this
    ''' style below behave the same way.
    ''' </summary>
    Public Function Get_BillList(ByVal mhcode As String, ByVal fdate As Date, ByVal tdate As Date) As DataTable
        Dim objDAL As New OPBillDAL
        Get_BillList = objDAL.Get_BillList(mhcode, fdate, tdate)
    End Function

    Public Function Get_Searchpat(ByVal rpcslno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Get_Searchpat = objDAL.Get_Searchpat(rpcslno)
    End Function

    ''' <summary>
    ''' Same signature as Get_BillList, but it calls the DAL's refund list.
    ''' </summary>
    Public Function Get_BillRefundList(ByVal mhcode As String, ByVal fdate As Date, ByVal tdate As Date) As DataTable
        Dim objDAL As New OPBillDAL
        Get_BillRefundList = objDAL.Get_BillRefundList(mhcode, fdate, tdate)
    End Function

    Public Function Get_Searchpatref(ByVal rfcslno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Get_Searchpatref = objDAL.Get_Searchpatref(rfcslno)
    End Function

    Public Function Get_Searchdetails(ByVal rfcslno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Get_Searchdetails = objDAL.Get_Searchdetails(rfcslno)
    End Function

    Public Function Getopbillprint(ByVal rpcslno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Getopbillprint = objDAL.Getopbillprint(rpcslno)
    End Function

    ''' <summary>
    ''' GetAmountBillRefund and GetAmountBilled both take rpcslno and return Decimal. Each is a
    ''' separate DAL call.
    ''' </summary>
    Public Function GetAmountBillRefund(ByVal rpcslno As String) As Decimal
        Dim objDAL As New OPBillDAL
        GetAmountBillRefund = objDAL.GetAmountBillRefund(rpcslno)
    End Function

    Public Function GetAmountBilled(ByVal rpcslno As String) As Decimal
        Dim objDAL As New OPBillDAL
        GetAmountBilled = objDAL.GetAmountBilled(rpcslno)
    End Function

    ''' <summary>
    ''' Two strings in the order rpcslno, counter. The result is a String.
    ''' </summary>
    Public Function GetOPdaycloseOPBill(ByVal rpcslno As String, ByVal counter As String) As String
        Dim objDAL As New OPBillDAL
        GetOPdaycloseOPBill = objDAL.GetOPdaycloseOPBill(rpcslno, counter)
    End Function

    ''' <summary>
    ''' The part-payment lookups here take no arguments and return the DAL's result as is.
    ''' </summary>
    Public Function GetcustomerforPartPay() As DataTable
        Dim objDAL As New OPBillDAL
        GetcustomerforPartPay = objDAL.GetcustomerforPartPay
    End Function

    Public Function GetbankdepforPartPay() As DataTable
        Dim objDAL As New OPBillDAL
        GetbankdepforPartPay = objDAL.GetbankdepforPartPay
    End Function

    ''' <summary>
    ''' Receipt number generation happens in the DAL for the given mhcode. Nothing is reserved or
    ''' held here.
    ''' </summary>
    Public Function GenOPrcptno(ByVal mhcode As String) As String
        Dim objDAL As New OPBillDAL
        GenOPrcptno = objDAL.GenOPrcptno(mhcode)
    End Function

    Public Function GetCucodeforpartpay() As String
        Dim objDAL As New OPBillDAL
        GetCucodeforpartpay = objDAL.GetCucodeforpartpay
    End Function

    ''' <summary>
    ''' The local named objBAL is an OPBillDAL instance, the same kind of object used everywhere
    ''' else in this class.
    ''' </summary>
    Public Function GetPatientVisitCount(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String) As Integer
        Dim objBAL As New OPBillDAL
        Return objBAL.GetPatientVisitCount(ptNo, dtVisit, mhCode)
    End Function

    ''' <summary>
    ''' Parameter order here is dtVisit, ptNo, mhCode, which differs from the ptNo, dtVisit, mhCode
    ''' order of GetPatientVisitCount above.
    ''' </summary>
    Public Function SaveVisitKey(ByVal dtVisit As Date, ByVal ptNo As String, ByVal mhCode As String) As String
        Dim objBAL As New OPBillDAL
        Return objBAL.SaveVisitKey(dtVisit, ptNo, mhCode)
    End Function

    Public Function VisitReqForCustomer(ByVal cuCode As String) As String
        Dim objBAL As New OPBillDAL
        Return objBAL.VisitReqForCustomer(cuCode)
    End Function

    ''' <summary>
    ''' doCode and strStatus are optional. strStatus reaches the DAL as "N" when omitted.
    ''' </summary>
    Public Function GetPatientVisitDetails(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String, Optional ByVal doCode As String = "", Optional ByVal strStatus As String = "N") As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetPatientVisitDetails(ptNo, dtVisit, mhCode, doCode, strStatus)
    End Function

    Public Function GetVisitReqFromOpparm() As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetVisitReqFromOpparm
    End Function

    ''' <summary>
    ''' Three strings in the order scCode, pdCode, mhCode.
    ''' </summary>
    Public Function GetSchemeRate(ByVal scCode As String, ByVal pdCode As String, ByVal mhCode As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetSchemeRate(scCode, pdCode, mhCode)
    End Function

    Public Function UserWiseDiscount(ByVal usCode As String, ByVal mhCode As String) As DataTable
        Dim objDAL As New OPBillDAL
        UserWiseDiscount = objDAL.UserWiseDiscount(usCode, mhCode)
    End Function

    Public Function GetPolicyFromPatientInsurance(ByVal vscSlno As String) As String
        Dim objDAL As New OPBillDAL
        GetPolicyFromPatientInsurance = objDAL.GetPolicyFromPatientInsurance(vscSlno)
    End Function

    ''' <summary>
    ''' Four strings in the order rpcSlno, mode, machine, sFrom. The returned String is the DAL's
    ''' verdict, passed back unchanged.
    ''' </summary>
    Public Function CheckForOpBilling(ByVal rpcSlno As String, ByVal mode As String, ByVal machine As String, ByVal sFrom As String) As String
        Dim objDAL As New OPBillDAL
        CheckForOpBilling = objDAL.CheckForOpBilling(rpcSlno, mode, machine, sFrom)
    End Function

    ''' <summary>
    ''' GetSurgerymastDetails, GetSurgeryOtherDetails, GetSurgeryDoctorDetails and GetSurgeryDetails
    ''' all take srSlno. Each makes its own DAL call.
    ''' </summary>
    Public Function GetSurgerymastDetails(ByVal srSlno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        GetSurgerymastDetails = ObjDAL.GetSurgerymastDetails(srSlno)
    End Function

    Public Function GetSurgeryOtherDetails(ByVal srSlno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        GetSurgeryOtherDetails = ObjDAL.GetSurgeryOtherDetails(srSlno)
    End Function

    Public Function GetSurgeryDoctorDetails(ByVal srSlno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        GetSurgeryDoctorDetails = ObjDAL.GetSurgeryDoctorDetails(srSlno)
    End Function

    Public Function GetSurgeryDetails(ByVal srSlno As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        GetSurgeryDetails = ObjDAL.GetSurgeryDetails(srSlno)
    End Function

    ''' <summary>
    ''' The Dictionary the DAL builds is returned as the same object, not copied or checked here.
    ''' </summary>
    Public Function ValidationBeforeSave(ByVal vscSlno As String, ByVal ptNo As String, ByVal opcslno As String, ByVal editmode As String) As Dictionary(Of String, String)
        Dim objDAL As New OPBillDAL
        Return objDAL.ValidationBeforeSave(vscSlno, ptNo, opcslno, editmode)
    End Function

    ''' <summary>
    ''' DueAlertParameter and the currency lookups below take no arguments. ObjBal is an OPBillDAL
    ''' despite its name.
    ''' </summary>
    Public Function DueAlertParameter() As String
        Dim ObjBal As New OPBillDAL
        Return ObjBal.DueAlertParameter
    End Function

    Public Function GetCurrencyAsDt() As DataTable
        Dim ObjBal As New OPBillDAL
        Return ObjBal.GetCurrencyAsDt
    End Function

    Public Function GetCurrencyNotation() As String
        Dim ObjBal As New OPBillDAL
        Return ObjBal.GetCurrencyNotation()
    End Function

    Public Function GetConsolidateBillAgVisit(ByVal vscSlno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetConsolidateBillAgVisit(vscSlno)
    End Function

    Public Function GetBillsl() As DataTable
        Dim objDAl As New OPBillDAL
        Return objDAl.GetBillsl()
    End Function

    ''' <summary>
    ''' Returns a Double as produced by the DAL. Nothing is rounded here.
    ''' </summary>
    Public Function GetCoperBasedOnCategory(ByVal insSlno As String, ByVal pdCode As String) As Double
        Dim objDAl As New OPBillDAL
        Return objDAl.GetCoperBasedOnCategory(insSlno, pdCode)
    End Function

    Public Function GetExcludedCategoryStatus(ByVal insSlno As String, ByVal pdCode As String) As String
        Dim objDAl As New OPBillDAL
        Return objDAl.GetExcludedCategoryStatus(insSlno, pdCode)
    End Function

    ''' <summary>
    ''' crAmount is a Double. The returned String is the DAL's outcome of the check.
    ''' </summary>
    Public Function CustomerCreditLimitChecking(ByVal cuCode As String, ByVal dtVisit As Date, ByVal crAmount As Double) As String
        Dim objBAl As New OPBillDAL
        Return objBAl.CustomerCreditLimitChecking(cuCode, dtVisit, crAmount)
    End Function

    ''' <summary>
    ''' prvCramount defaults to 0. For example, PatientCreditLimitChecking(ptNo, cuCode, dtVisit,
    ''' 500) passes 500 as crAmount and 0 as prvCramount.
    ''' </summary>
    Public Function PatientCreditLimitChecking(ByVal ptNo As String, ByVal cuCode As String, ByVal dtVisit As Date, ByVal crAmount As Double, Optional ByVal prvCramount As Double = 0) As String
        Dim objBAL As New OPBillDAL
        Return objBAL.PatientCreditLimitChecking(ptNo, cuCode, dtVisit, crAmount, prvCramount)
    End Function

    Public Function GetCategoryCode(ByVal pdCode As String) As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetCategoryCode(pdCode)
    End Function

    Public Function GetOpcreditCollectionFlag() As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetOpcreditCollectionFlag()
    End Function

    ''' <summary>
    ''' Same signature and argument order as ChangeInsurance, but it calls the DAL's
    ''' ReloadInsurance.
    ''' </summary>
    Public Function ReloadInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal vscslno As String, ByVal sccode As String, ByVal docode As String, ByVal insslno As String) As Boolean
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.ReloadInsurance(ptno, mhcode, vscslno, sccode, docode, insslno)
    End Function

    Public Function GetPatientFeedbackParameter(ByVal mhcode As String) As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetPatientFeedbackParameter(mhcode)
    End Function

    ''' <summary>
    ''' Returns the DAL's flag for the given insSlno as a String.
    ''' </summary>
    Public Function GetRecalcFlagForInsurance(ByVal insSlno As String) As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetRecalcFlagForInsurance(insSlno)
    End Function

    Public Function GetClinicWiseNewOld(ByVal mhCode As String) As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetClinicWiseNewOld(mhCode)
    End Function

    ''' <summary>
    ''' Takes ptNo and mhCode, while GetDue_AmountDetailsOP at the end also accepts an optional
    ''' Cucode.
    ''' </summary>
    Public Function GetDueAmountDetails(ByVal ptNo As String, ByVal mhCode As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetDueAmountDetails(ptNo, mhCode)
    End Function

    Public Function GetCurrency() As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetCurrency()
    End Function

    Public Function GetPatientAppointmentNotes(ByVal slno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetPatientAppointmentNotes(slno)
    End Function

    Public Function GetSessionDetails() As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetSessionDetails
    End Function

    ''' <summary>
    ''' Two strings in the order opcSlno, opNo. The DAL's table is returned as is.
    ''' </summary>
    Public Function SpiltConsoleBills(ByVal opcSlno As String, ByVal opNo As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.SpiltConsoleBills(opcSlno, opNo)
    End Function

    Public Function GetPrintConfirmParameter() As String
        Dim objDAL As New OPBillDAL
        Return objDAL.GetPrintConfirmParameter
    End Function

    ''' <summary>
    ''' CheckForDetailBillModification and GetDetailMasterDifference both take opcSlno. Each makes
    ''' its own DAL call.
    ''' </summary>
    Public Function CheckForDetailBillModification(ByVal opcSlno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.CheckForDetailBillModification(opcSlno)
    End Function

    Public Function GetDetailMasterDifference(ByVal opcSlno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetDetailMasterDifference(opcSlno)
    End Function

    Public Function GetConsolidateCollection(ByVal opcSlno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetConsolidateCollection(opcSlno)
    End Function

    ''' <summary>
    ''' Two strings in the order opcSlno, sFrom. The result is a String.
    ''' </summary>
    Public Function CheckConsolidateStatus(ByVal opcSlno As String, ByVal sFrom As String) As String
        Dim objDAL As New OPBillDAL
        Return objDAL.CheckConsolidateStatus(opcSlno, sFrom)
    End Function

    Public Function GetDueCollectionDetails(ByVal ptNo As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetDueCollectionDetails(ptNo)
    End Function

    Public Function GetDueCollectionDetailsForPrint(ByVal opcSlno As String) As DataTable
        Dim objDAL As New OPBillDAL
        Return objDAL.GetDueCollectionDetailsForPrint(opcSlno)
    End Function

    ''' <summary>
    ''' Returns the DAL's String result for opcslno. Nothing here links it to DeleteOPConsoleBill,
    ''' so a caller must make both calls itself.
    ''' </summary>
    Public Function CheckDeleteOPConsoleBill(ByVal opcslno As String) As String
        Dim objDAL As New OPBillDAL
        Return objDAL.CheckDeleteOPConsoleBill(opcslno)
    End Function

    Public Function GetEmployeeWiseDetails(ByVal Filter As String) As DataTable
        Dim ObjDAL As New OPBillDAL
        Return ObjDAL.GetEmployeeWiseDetails(Filter)
    End Function

    ''' <summary>
    ''' The parameter _VscSlno is forwarded unchanged, and the result is set through the function
    ''' name.
    ''' </summary>
    Public Function GetTaxDetailsOfVisit(ByVal _VscSlno As String) As DataTable
        Dim objDAL As New OPBillDAL
        GetTaxDetailsOfVisit = objDAL.GetTaxDetailsOfVisit(_VscSlno)
    End Function

    Public Function GetVatEnabledFlag(ByVal mhcode As String) As String
        Dim objDAL As New OPBillDAL
        GetVatEnabledFlag = objDAL.GetVatEnabledFlag(mhcode)
    End Function

    ''' <summary>
    ''' doctorList is one string. prSlNo and sFrom are optional and forwarded at their declared
    ''' defaults when omitted.
    ''' </summary>
    Public Function GetPendingRequestDetails(ByVal pt_no As String, ByVal vstDt As Date, ByVal oucode As String, ByVal doctorList As String, Optional ByVal prSlNo As String = "", Optional ByVal sFrom As String = "") As DataTable
        Dim objDAL As New OPBillDAL
        GetPendingRequestDetails = objDAL.GetPendingRequestDetails(pt_no, vstDt, oucode, doctorList, prSlNo, sFrom)
    End Function

    ''' <summary>
    ''' The order here is _PcCode then _InsSlno, the reverse of GetCoperBasedOnCategory's insSlno
    ''' then pdCode.
    ''' </summary>
    Public Function GetCopayPercBasedOnCategory(ByVal _PcCode As String, ByVal _InsSlno As String) As DataTable
        Dim objDAL As New OPBillDAL
        GetCopayPercBasedOnCategory = objDAL.GetCopayPercBasedOnCategory(_PcCode, _InsSlno)
    End Function

    Public Function GetOpRoudingDetails(ByVal mhCode As String) As DataTable
        Dim objDAL As New OPBillDAL
        GetOpRoudingDetails = objDAL.GetOpRoudingDetails(mhCode)
    End Function

    ''' <summary>
    ''' Returns the DAL's payment-mode breakdown for OpcSlno, set through the function name.
    ''' </summary>
    Public Function GetPaymentModewiseAmount(ByVal OpcSlno As String) As DataTable
        Dim objDAL As New OPBillDAL
        GetPaymentModewiseAmount = objDAL.GetPaymentModewiseAmount(OpcSlno)
    End Function

    ''' <summary>
    ''' Three arguments in the order PatientNo, dtVisit, sDoCode. Only the date is not a string.
    ''' </summary>
    Public Function GetPendingSurgeryRequestDetails(ByVal PatientNo As String, ByVal dtVisit As Date, ByVal sDoCode As String) As DataTable
        Dim objBAL As New OPBillDAL
        Return objBAL.GetPendingSurgeryRequestDetails(PatientNo, dtVisit, sDoCode)
    End Function

    Public Function GetPendingBillRefund(ByVal OutletCode As String, ByVal filter As String) As DataTable
        Dim objBAL As New OPBillDAL
        Return objBAL.GetPendingBillRefund(OutletCode, filter)
    End Function

    ''' <summary>
    ''' Three strings and a list, in the order mhcode, machine, user, List. The list is the caller's
    ''' own object.
    ''' </summary>
    Public Function UpdateBillRefund(ByVal mhcode As String, ByVal machine As String, ByVal user As String, ByVal List As List(Of OPBillDto)) As Boolean
        Dim objBAL As New OPBillDAL
        Return objBAL.UpdateBillRefund(mhcode, machine, user, List)
    End Function

    ''' <summary>
    ''' Four strings in the order bmcslno, pdCode, bmccnt, MhCode.
    ''' </summary>
    Public Function GetTotalQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String) As DataTable
        Dim objBAL As New OPBillDAL
        Return objBAL.GetTotalQuantityRequested(bmcslno, pdCode, bmccnt, MhCode)
    End Function

    Public Function GetRequestSlnos(ByVal bmcslno As String, ByVal MhCode As String) As DataTable
        Dim objBAL As New OPBillDAL
        Return objBAL.GetRequestSlnos(bmcslno, MhCode)
    End Function

    ''' <summary>
    ''' Takes no arguments. The DAL's table is returned as is.
    ''' </summary>
    Public Function GetthresholdAlertHr() As DataTable
        Dim objBAL As New OPBillDAL
        Return objBAL.GetthresholdAlertHr()
    End Function

    ''' <summary>
    ''' Cucode is optional and forwarded at its declared default when omitted.
    ''' </summary>
    Public Function GetDue_AmountDetailsOP(ByVal ptNo As String, ByVal mhCode As String, Optional ByVal Cucode As String = "") As DataTable
        Dim objBAL As New OPBillDAL
        Return objBAL.GetDue_AmountDetailsOP(ptNo, mhCode, Cucode)
    End Function

End Class
