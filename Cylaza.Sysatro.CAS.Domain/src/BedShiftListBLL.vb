' Bed-shift request handling and discharge-bill payee allocation are both served by forwarding
' each call to a new BedshiftListDAL. No method validates or changes its input. The one exception
' is GetCreditLimit, which adds a fixed second argument. The class keeps no fields, so calls are
' independent and need no set order. Success flags, generated numbers and tables come straight
' from the data layer.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class BedShiftListBLL

#Region "Retrieve"
    ''' <summary>
    ''' A new BedshiftListDAL is created for each call, and the same holds for every method in this
    ''' class.
    ''' </summary>
    Public Function GetIPparamdetl(ByVal mhcode As String) As DataTable
        Return New BedshiftListDAL().GetIPparamdetl(mhcode)

    End Function

    Public Function GetIPApprvlPending(ByVal mhcode As String) As DataTable
        Return New BedshiftListDAL().GetIPApprvlPending(mhcode)
    End Function

    Public Function GetIPApprvd(ByVal mhcode As String) As DataTable
        Return New BedshiftListDAL().GetIPApprvd(mhcode)
    End Function
    Public Function GetAssmntPending(ByVal mhcode As String) As DataTable
        Return New BedshiftListDAL().GetAssmntPending(mhcode)
    End Function


    Public Function GetNSApprvlPending(ByVal mhcode As String) As DataTable
        Return New BedshiftListDAL().GetNSApprvlPending(mhcode)
    End Function

    Public Function GetREQNSApprvlPending(ByVal mhcode As String) As DataTable
        Return New BedshiftListDAL().GetREQNSApprvlPending(mhcode)
    End Function

    Public Function Getbedshiftreq(ByVal bscslno As String) As DataTable
        Return New BedshiftListDAL().Getbedshiftreq(bscslno)

    End Function
    ''' <summary>
    ''' rtcode and pttype default to empty strings, and those values are forwarded unchanged when
    ''' the caller omits them.
    ''' </summary>
    Public Function Getbedlistdrop(ByVal mhcode As String, Optional ByVal rtcode As String = "", Optional ByVal pttype As String = "") As DataTable
        Return New BedshiftListDAL().Getbedlistdrop(mhcode, rtcode, pttype)
    End Function

    ''' <summary>
    ''' The Boolean result comes from the data layer. This method adds no checks before the update.
    ''' </summary>
    Public Function UpdateSave(ByVal saveDto As PendingBedShiftRequestDto) As Boolean
        Return New BedshiftListDAL().UpdateSave(saveDto)
    End Function
    ''' <summary>
    ''' Delete and Checksystem each take a single key string and return the data layer's Boolean as
    ''' it is.
    ''' </summary>
    Public Function Delete(ByVal bscslno As String) As Boolean
        Return New BedshiftListDAL().Delete(bscslno)
    End Function
    Public Function Checksystem(ByVal dmcslno As String) As Boolean
        Return New BedshiftListDAL().Checksystem(dmcslno)
    End Function


#End Region

#Region "Disbill payee Alloc"

    ''' <summary>
    ''' The FrmDate to ToDate range is forwarded unchanged, and no order between the two dates is
    ''' enforced here.
    ''' </summary>
    Public Function GetDischargebillPending(ByVal mhcode As String, ByVal FrmDate As Date, ByVal ToDate As Date) As DataTable
        Return New BedshiftListDAL().GetDischargebillPending(mhcode, FrmDate, ToDate)
    End Function

    Public Function GetDisbillpayeesearch(ByVal mhcode As String, ByVal FrmDate As Date, ByVal ToDate As Date) As DataTable
        Return New BedshiftListDAL().GetDisbillpayeesearch(mhcode, FrmDate, ToDate)
    End Function

    Public Function GetDisbillPendingsingle(ByVal dmcslno As String) As DataTable
        Return New BedshiftListDAL().GetDisbillPendingsingle(dmcslno)

    End Function
    Public Function GetOpParam() As DataTable
        Return New BedshiftListDAL().GetOpParam()
    End Function

    Public Function GetStaffdet(ByVal aliasnm As String) As DataTable
        Return New BedshiftListDAL().GetStaffdet(aliasnm)
    End Function


    ''' <summary>
    ''' PREPAREDDT is passed as a Date along with dmno, with no conversion.
    ''' </summary>
    Public Function GetDisbillPendingsinglesearchmode(ByVal dmno As String, ByVal PREPAREDDT As Date) As DataTable
        Return New BedshiftListDAL().GetDisbillPendingsinglesearchmode(dmno, PREPAREDDT)
    End Function


    Public Function GetDisbillPendingsinglesearchLoadmode(ByVal dmno As String, ByVal dmcslno As String) As DataTable
        Return New BedshiftListDAL().GetDisbillPendingsinglesearchLoadmode(dmno, dmcslno)
    End Function

    ''' <summary>
    ''' The returned string is produced by the data layer for the given mhcode and is not formatted
    ''' here.
    ''' </summary>
    Public Function GetAllocbillno(ByVal mhcode As String) As String
        Return New BedshiftListDAL().GetAllocbillno(mhcode)
    End Function

    ''' <summary>
    ''' fyear and mhcode are both forwarded as strings, and the returned value is not checked here.
    ''' </summary>
    Public Function GetDPCSLNO(ByVal fyear As String, ByVal mhcode As String) As String
        Return New BedshiftListDAL().GetDPCSLNO(fyear, mhcode)
    End Function
    Public Function Getfinyear() As String
        Return New BedshiftListDAL().Getfinyear()
    End Function

    Public Function GetAdvance(ByVal ipno As String, ByVal mhcode As String) As DataTable
        Return New BedshiftListDAL().GetAdvance(ipno, mhcode)
    End Function

    ''' <summary>
    ''' The String result is whatever the data layer returns for the save.
    ''' </summary>
    Public Function SaveDisbillPayeeAlloc(ByVal Dblpayaloc As DisbillpayeeallocDtomast) As String
        Return New BedshiftListDAL().SaveDisbillPayeeAlloc(Dblpayaloc)
    End Function
    ''' <summary>
    ''' sReason defaults to an empty string. Both the master and detail DTOs are forwarded along
    ''' with the keys.
    ''' </summary>
    Public Function DeleteDisbillPayeeAlloc(ByVal dmcslno As String, ByVal mhcode As String, ByVal Dblpayaloc As DisbillpayeeallocDtomast, ByVal DblpayalocDto As DisbillpayeeallocDto, Optional ByVal sReason As String = "") As Boolean
        Return New BedshiftListDAL().DeleteDisbillPayeeAlloc(dmcslno, mhcode, Dblpayaloc, DblpayalocDto, sReason)
    End Function

    Public Function GetEmployee(ByVal Filter As String) As DataTable
        Return New BedshiftListDAL().GetEmployee(Filter)
    End Function

    Public Function GetEmployeeDetails(ByVal empcode As String) As DataTable
        Return New BedshiftListDAL().GetEmployeeDetails(empcode)
    End Function
    Function CheckPostingOfIP(ByVal dpno As String, ByVal dmcslno As String) As String
        Return New BedshiftListDAL().CheckPostingOfIP(dpno, dmcslno)
    End Function

    Function GetPackageBedAvail(ByVal pkCode As String, bedCode As String, ipNO As String) As Integer
        Return New BedshiftListDAL().GetPackageBedAvail(pkCode, bedCode, ipNO)
    End Function
    ''' <summary>
    ''' The second argument is always an empty string, so callers cannot pass their own value
    ''' through this method.
    ''' </summary>
    Public Function GetCreditLimit(ByVal IPNo As String) As DataTable
        Return New BedshiftListDAL().GetCreditLimit(IPNo, "")
    End Function
    ''' <summary>
    ''' With no declared return type, the result is typed as Object.
    ''' </summary>
    Public Function GetBlockedBillData(ByVal billNo As String)
        Return New BedshiftListDAL().GetBlockedBillData(billNo)
    End Function
#End Region

End Class
