' Forwards e-claim resubmission requests to the data layer. Each public function creates a fresh
' EclaimResubmissionDAL, passes its arguments on in the same order, and returns that call's result
' unchanged. The class keeps no fields, so calls share no state and this layer enforces no order
' between them. Most functions take an EclaimResubmissionDto as their only input. The rest take no
' argument, plain strings, SQL text or a DataSet. Nothing here catches exceptions, so anything the
' data layer throws reaches the caller as thrown.
Imports System
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.Security

''' <summary>
''' There are no fields and no constructor logic, so an instance can be created wherever needed and
''' kept or discarded freely. Work done through one instance leaves no trace in another.
''' </summary>
Public Class EclaimResubmissionBLL


    ''' <summary>
    ''' A new data-layer object is built on every call instead of being held in a field, so no
    ''' connection or cached data is carried over from an earlier call by this class. With no
    ''' parameter, the result depends only on what the data layer reads.
    ''' </summary>
    Public Function GetTpa() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetTpa()
    End Function
    Public Function GetInsurance() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetInsurance()
    End Function
    ''' <summary>
    ''' The dto reference is handed on exactly as received. No field of it is checked, defaulted or
    ''' filled here, so a Nothing dto or unset values reach the data layer unchanged; the same holds
    ''' for every dto-taking function below.
    ''' </summary>
    Public Function GetTpaInsuranceList(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetTpaInsuranceList(_dto)
    End Function
    Public Function GetInsuranceNetworkList(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetInsuranceNetworkList(_dto)
    End Function
    ''' <summary>
    ''' Both optional strings default to the empty string. A call such as GetTpaNetworkList("T1")
    ''' therefore forwards ("T1", "", "") to the data layer, with the three arguments kept in their
    ''' declared order.
    ''' </summary>
    Public Function GetTpaNetworkList(ByVal TpaCode As String, Optional ByVal _FltrCondition As String = "", Optional ByVal PoCode As String = "") As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetTpaNetworkList(TpaCode, _FltrCondition, PoCode)
    End Function
    Public Function GetRemittanceDate(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetRemittanceDate(_dto)
    End Function
    ''' <summary>
    ''' The returned DataTable is passed back untouched. This layer neither inspects row counts nor
    ''' turns an empty table into an error, so callers must handle empty or Nothing results
    ''' themselves.
    ''' </summary>
    Public Function ClaimRequired(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.ClaimRequired(_dto)
    End Function
    Public Function GetOpparmConcode() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetOpparmConcode()
    End Function
    Public Function GetSenderId(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetSenderId(_dto)
    End Function
    Public Function GetReceiverIdAndPayerId(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetReceiverIdAndPayerId(_dto)
    End Function
    Public Function GetRemno(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetRemno(_dto)
    End Function
    Public Function GetFullyPaid(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetFullyPaid(_dto)
    End Function
    ''' <summary>
    ''' This function takes no input, so nothing at this level can make its answer vary by claim or
    ''' bill. Whatever the data layer reads decides the result.
    ''' </summary>
    Public Function CheckForClaimSplit() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.CheckForClaimSplit()
    End Function
    ''' <summary>
    ''' The Ipc, Bil, Opc, Opr and pharmacy split bill queries are separate functions with identical
    ''' dto signatures. Nothing here branches on the dto, so choosing which one to call is left
    ''' entirely to the caller.
    ''' </summary>
    Public Function GetIpcBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetIpcBills(_dto)
    End Function
    Public Function GetBilBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetBilBills(_dto)
    End Function
    Public Function GetOpcBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetOpcBills(_dto)
    End Function
    Public Function GetOprBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetOprBills(_dto)
    End Function
    Public Function GetPharmacysplitBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetPharmacysplitBills(_dto)
    End Function
    ''' <summary>
    ''' The Y and N variants take the same dto and differ only in which data-layer method they
    ''' invoke. The caller makes the whole choice between them.
    ''' </summary>
    Public Function EclaimDenialSavestatusY(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.EclaimDenialSavestatusY(_dto)
    End Function
    Public Function EclaimDenialSavestatusN(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.EclaimDenialSavestatusN(_dto)
    End Function
    Public Function GetMultihosp() As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetMultihosp()
    End Function
    Public Function GetGenerateBills(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetGenerateBills(_dto)
    End Function
    Public Function GetInvoiceDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetInvoiceDetails(_dto)
    End Function
    ''' <summary>
    ''' The OPR, BIL and PBL activity functions, and the item-activity trio after them, mirror each
    ''' other. Each forwards the same dto shape to its own data-layer method, so adding a new bill
    ''' type here means adding a matching pair.
    ''' </summary>
    Public Function GetActivityOPR(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetActivityOPR(_dto)
    End Function
    Public Function GetActivityBIL(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetActivityBIL(_dto)
    End Function
    Public Function GetActivityPBL(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetActivityPBL(_dto)
    End Function
    Public Function GetItemActivityOPR(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetItemActivityOPR(_dto)
    End Function
    Public Function GetItemActivityBIL(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetItemActivityBIL(_dto)
    End Function
    Public Function GetItemActivityPBL(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetItemActivityPBL(_dto)
    End Function
    Public Function LockDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.LockDetails(_dto)
    End Function
    Public Function BillDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.BillDetails(_dto)
    End Function
    Public Function GetInsslnoDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetInsslnoDetails(_dto)
    End Function
    Public Function GetClaimAndApproval(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetClaimAndApproval(_dto)
    End Function
    Public Function GetInspprovalcode(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetInspprovalcode(_dto)
    End Function
    Public Function GetDiagnosisData(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetDiagnosisData(_dto)
    End Function
    Public Function GetEjadadet(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetEjadadet(_dto)
    End Function
    Public Function GetPrimaryKey(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetPrimaryKey(_dto)
    End Function
    Public Function GetIcCategoryDetails(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetIcCategoryDetails(_dto)
    End Function
    ''' <summary>
    ''' Boolean results come straight from the data layer. This class adds no retry or compensating
    ''' step, so acting on a False result or an exception is the caller's responsibility.
    ''' </summary>
    Public Function AddInsuranceAndDiaganosisDetails(ByVal _dto As EclaimResubmissionDto) As Boolean
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.AddInsuranceAndDiaganosisDetails(_dto)
    End Function
    Public Function GetEclaimdenialCount(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetEclaimdenialCount(_dto)
    End Function
    Public Function UpdateEclaimremitance(ByVal _dto As EclaimResubmissionDto) As Boolean
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.UpdateEclaimremitance(_dto)
    End Function
    ''' <summary>
    ''' erstring carries no ByVal or ByRef keyword, so Visual Basic passes it by value. Any value
    ''' assigned to it further down stays inside this call. The table name and SQL text go on
    ''' unchanged, with no checks made here.
    ''' </summary>
    Public Function DatasetFill(ByVal tablename As String, ByVal sSql As String, erstring As String) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.DatasetFill(tablename, sSql, erstring)
    End Function
    ''' <summary>
    ''' This function uses the same argument order as DatasetFill (table name, SQL text, error
    ''' string) and the same by-value erstring. Only the data-layer method it calls differs.
    ''' </summary>
    Public Function DatasetFillClinical(ByVal tablename As String, ByVal sSql As String, erstring As String) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.DatasetFillClinical(tablename, sSql, erstring)
    End Function
    ''' <summary>
    ''' erstring is ByRef here, so the caller's own variable is passed on to the data layer's
    ''' SingleValue. After return, the caller sees that variable as it stands once that call
    ''' finishes.
    ''' </summary>
    Public Function SingleValue(ByVal sSql As String, ByRef erstring As String) As String
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.SingleValue(sSql, erstring)
    End Function
    Public Function GetUserRights(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetUserRights(_dto)
    End Function
    ''' <summary>
    ''' Unlike most neighbours, this returns a String directly rather than a table. The value is
    ''' whatever the data layer returns, and no empty or Nothing check is applied here.
    ''' </summary>
    Public Function GetLicenceval(ByVal _dto As EclaimResubmissionDto) As String
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetLicenceval(_dto)
    End Function
    Public Function DenialDetails(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.DenialDetails(_dto)
    End Function
    Public Function SaveDenialDetails(ByVal _dto As EclaimResubmissionDto) As Boolean
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.SaveDenialDetails(_dto)
    End Function
    Public Function GetProcedureDetails(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetProcedureDetails(_dto)
    End Function
    Public Function GetProcedureDetailsPBL(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetProcedureDetailsPBL(_dto)
    End Function
    ''' <summary>
    ''' tpain is optional and defaults to the empty string. The Opc, BIL, OPR and PBL bill-amount
    ''' functions below share this default and pass-through, so omitting it always forwards "".
    ''' </summary>
    Public Function GetIpcBillAmount(ByVal _dto As EclaimResubmissionDto, Optional ByVal tpain As String = "") As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetIpcBillAmount(_dto, tpain)
    End Function
    Public Function GetOpcBillAmount(ByVal _dto As EclaimResubmissionDto, Optional ByVal tpain As String = "") As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetOpcBillAmount(_dto, tpain)
    End Function
    ''' <summary>
    ''' Each bill type has a separate bill-amount function and net-amount function, and both take
    ''' the same dto. This class imposes no order between them, so any sequence the results depend
    ''' on must be kept by the caller.
    ''' </summary>
    Public Function OpcNetAmountCalculation(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.OpcNetAmountCalculation(_dto)
    End Function
    Public Function GetBILBillAmount(ByVal _dto As EclaimResubmissionDto, Optional ByVal tpain As String = "") As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetBILBillAmount(_dto, tpain)
    End Function
    Public Function BILNetAmountCalculation(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.BILNetAmountCalculation(_dto)
    End Function
    Public Function GetOPRBillAmount(ByVal _dto As EclaimResubmissionDto, Optional ByVal tpain As String = "") As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetOPRBillAmount(_dto, tpain)
    End Function
    Public Function OPRNetAmountCalculation(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.OPRNetAmountCalculation(_dto)
    End Function
    Public Function GetPBLBillAmount(ByVal _dto As EclaimResubmissionDto, Optional ByVal tpain As String = "") As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetPBLBillAmount(_dto, tpain)
    End Function
    Public Function PBLNetAmountCalculation(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.PBLNetAmountCalculation(_dto)
    End Function
    ''' <summary>
    ''' The denial amount, denial details and denial type queries each return a DataSet rather than
    ''' a DataTable. Callers must therefore pick the table they need out of the set themselves.
    ''' </summary>
    Public Function GetDenialAmount(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetDenialAmount(_dto)
    End Function
    Public Function GetDenialDetails(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetDenialDetails(_dto)
    End Function
    Public Function EclaimDenialUpdate(ByVal _dto As EclaimResubmissionDto) As Boolean
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.EclaimDenialUpdate(_dto)
    End Function
    Public Function GetDenialTypeDetails(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetDenialTypeDetails(_dto)
    End Function
    Public Function GetHospitalDetails() As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetHospitalDetails()
    End Function
    Public Function GetRemittanceFileName(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetRemittanceFileName(_dto)
    End Function
    Public Function GetSenderName(ByVal _dto As EclaimResubmissionDto) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetSenderName(_dto)
    End Function
    ''' <summary>
    ''' Integer results such as this one are returned as the data layer gives them, with no range,
    ''' zero or negative check at this level.
    ''' </summary>
    Public Function ExcludeIcd(ByVal _dto As EclaimResubmissionDto) As Integer
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.ExcludeIcd(_dto)
    End Function
    Public Function GetIcdCount(ByVal _dto As EclaimResubmissionDto) As Integer
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetIcdCount(_dto)
    End Function
    Public Function SaveAttachment(ByVal _dto As EclaimResubmissionDto) As Boolean
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.SaveAttachment(_dto)
    End Function
    ''' <summary>
    ''' This function takes the remno string directly instead of a dto, so a caller holding only
    ''' that value can use it without building a dto.
    ''' </summary>
    Public Function GetSenderType(ByVal remno As String) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetSenderType(remno)
    End Function
    Public Function GetAttachment(ByVal _dto As EclaimResubmissionDto) As String
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetAttachment(_dto)
    End Function
    Public Function GetPreviousAttachment(ByVal _dto As EclaimResubmissionDto) As String
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetPreviousAttachment(_dto)
    End Function
    ''' <summary>
    ''' Despite its Get prefix, this returns a Boolean from the data layer, not a table of bills.
    ''' </summary>
    Public Function GetHoldedBills(ByVal _dto As EclaimResubmissionDto) As Boolean
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetHoldedBills(_dto)
    End Function
    Public Function GetAllPreviousAttachment(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetAllPreviousAttachment(_dto)
    End Function
    ''' <summary>
    ''' The caller's DataSet reference is handed on without being copied here. Whether the caller's
    ''' DataSet is altered depends only on the data layer.
    ''' </summary>
    Public Function GetHundredPerDiscount(ByVal dsdata As DataSet, ByVal billslno As String) As DataSet
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetHundredPerDiscount(dsdata, billslno)
    End Function
    ''' <summary>
    ''' code and type are both strings passed in that order. Swapping them at the call site would
    ''' compile and would not be caught here.
    ''' </summary>
    Public Function Getactivityflag(ByVal code As String, ByVal type As String) As String
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.Getactivityflag(code, type)
    End Function
    ''' <summary>
    ''' ModuleNo is forwarded unchanged; no format or empty check is done at this level.
    ''' </summary>
    Public Function GetDrgReq(ByVal ModuleNo As String) As DataTable
        Dim Obj As New Cylaza.Sysatro.CAS.SqlDataLayer.EclaimResubmissionDAL
        Return Obj.GetDrgReq(ModuleNo)
    End Function

End Class
