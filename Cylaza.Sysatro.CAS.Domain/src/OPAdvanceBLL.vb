' Forwards advance-entry requests to OPAdvanceDAL with no logic of its own. Each public function
' creates a new OPAdvanceDAL, passes its arguments through unchanged and returns that call's
' result as is. The class keeps no fields, so calls share no state and may be made in any order,
' and this layer adds no checks, defaults or error handling.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class OPAdvanceBLL

    ''' <summary>
    ''' Nothing to initialise, because the class holds no fields and every method builds its own DAL
    ''' object.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Function GetPatientInfo(ByVal ptno As String, ByVal hocode As String) As DataTable
        ' A fresh DAL per call means this class reuses and caches nothing between calls, and the
        ' same pattern repeats in every method below.
        Dim objadvDAL As New OPAdvanceDAL
        Return (objadvDAL.GetPatientInfo(ptno, hocode))
    End Function

    ''' <summary>
    ''' The advance date comes back as the DAL's String, not as a Date, so callers must parse it
    ''' themselves.
    ''' </summary>
    Public Function GetAdvDate() As String
        Dim objadvDAL As New OPAdvanceDAL
        Return (objadvDAL.GetAdvDate)
    End Function
    ''' <summary>
    ''' GetAdvNo and GetAdvSlNo are separate DAL calls keyed by the same HoCode, and nothing here
    ''' ties the two values together or keeps them in step.
    ''' </summary>
    Public Function GetAdvNo(ByVal HoCode As String) As String
        Dim objadvDAL As New OPAdvanceDAL
        Return (objadvDAL.GetAdvNo(HoCode))
    End Function


    Public Function GetAdvSlNo(ByVal HoCode As String) As String
        Dim objadvDAL As New OPAdvanceDAL
        Return (objadvDAL.GetAdvSlNo(HoCode))
    End Function

    ''' <summary>
    ''' mode defaults to an empty string when omitted and is forwarded as is, as are both DTOs; the
    ''' String returned is whatever the DAL reports for the save.
    ''' </summary>
    Public Function SaveAdvanceEntry(ByVal _advacnedto As OPAdvanceDto, ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As String
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.SaveAdvanceEntry(_advacnedto, _ApplogDTO, mode))

    End Function

    Public Function PrintAdvance(ByVal arslno As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.PrintAdvance(arslno))
    End Function

    ''' <summary>
    ''' The filter text reaches the DAL exactly as the caller built it; AdvanceSearch and
    ''' AdvanceDetails take the same kind of argument but call different DAL methods.
    ''' </summary>
    Public Function AdvanceSearch(ByVal _Filter As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.AdvanceSearch(_Filter))
    End Function

    Public Function AdvanceDetails(ByVal _Filter As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.AdvanceDetails(_Filter))
    End Function
    ''' <summary>
    ''' GetOPdayclose takes a counter that GetBLPHdayclose below does not; both return the DAL's
    ''' String result unchanged.
    ''' </summary>
    Public Function GetOPdayclose(ByVal arslno As String, ByVal counter As String, ByVal uscode As String, ByVal arddate As Date) As String
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetOPdayclose(arslno, counter, uscode, arddate))
    End Function

    Public Function GetBLPHdayclose(ByVal arslno As String, ByVal uscode As String, ByVal arddate As Date) As String
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetBLPHdayclose(arslno, uscode, arddate))
    End Function
    Public Function GetDiscountAuthority(ByVal usercode As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetDiscountAuthority(usercode))
    End Function
    Public Function GetHospital(ByVal Hocode As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetHospital(Hocode))
    End Function

    Public Function GetCounter(ByVal MHoCode As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetCounter(MHoCode))
    End Function

    Public Function GetOPD(ByVal counter As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetOPD(counter))
    End Function
    Public Function GetHON_FMONTH() As Integer
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetHON_FMONTH())
    End Function
    Public Function GetBankDetails() As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetBankDetails())
    End Function
    Public Function GetBankPaymentDetails() As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetBankPaymentDetails())
    End Function
    Public Function GetSwipemachines() As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetSwipemachines())
    End Function
    Public Function GetDefaultSwipemachine(ByVal swCode As String) As String
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetDefaultSwipemachine(swCode))
    End Function
    Public Function GetAdvanceHistory(ByVal _PatientId As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetAdvanceHistory(_PatientId))
    End Function

    ''' <summary>
    ''' Both keys go to the DAL together, in this order.
    ''' </summary>
    Public Function GetBillDetailsOfAdvance(ByVal _ArSlno As String, ByVal _MhCode As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetBillDetailsOfAdvance(_ArSlno, _MhCode))
    End Function
    Public Function GetMandatoryFieldList(ByVal screen As String) As DataTable
        Dim ObjadvanDAL As New OPAdvanceDAL
        Return (ObjadvanDAL.GetMandatoryFieldList(screen))
    End Function

End Class
