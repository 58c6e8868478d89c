' Routes refund work to SqlDataLayer.OpRefundDAL; every method creates its own DAL and returns the
' DAL's value unchanged. SaveRefundEntry takes a refund DTO and an applog DTO. The other methods
' look up the refund date, the refund number, the serial number, the HON_FMONTH value, patient
' information, refund details and search results. Two day-close checks are keyed by a refund
' serial and a counter.
Imports Cylaza.Sysatro.CAS.Core

Public Class OPRefundBLL

    Public Function GetRefDate() As String
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.GetRefDate()
    End Function

    Public Function GetRefNo(ByVal HoCode As String) As String
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.GetRefNo(HoCode)
    End Function

    ''' <summary>
    ''' Called without parentheses, which Visual Basic allows for a parameterless function; the DAL
    ''' method still runs.
    ''' </summary>
    Public Function GetHON_FMONTH() As String
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.GetHON_FMONTH
    End Function

    ''' <summary>
    ''' All five arguments, including the check string, pass to the DAL unchanged.
    ''' </summary>
    Public Function GetPatientInfo(ByVal advno As String, ByVal hocode As String, ByVal arSlno As String, ByVal dtArddate As Date, ByVal check As String) As DataTable
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()

        Return _OpRefundDAL.GetPatientInfo(advno, hocode, arSlno, dtArddate, check)
    End Function

    ''' <summary>
    ''' With the defaults, mode is an empty string, _IsBasedonRequest is False and ReqSlNo is an
    ''' empty string. ReqSlNo is forwarded whether or not the flag is set.
    ''' </summary>
    Public Function SaveRefundEntry(ByVal _OPRefundDto As OPRefundDto, ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "",
                                    Optional ByVal _IsBasedonRequest As Boolean = False, Optional ByVal ReqSlNo As String = "") As Boolean

        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.SaveRefundEntry(_OPRefundDto, _ApplogDTO, mode, _IsBasedonRequest, ReqSlNo)

    End Function

    Public Function GetRefSlNo(ByVal Lyear As Integer, ByVal HoCode As String) As String
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.GetRefSlNo(Lyear, HoCode)
    End Function

    Public Function RefundDetails(ByVal Rfslno As String) As DataTable
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.RefundDetails(Rfslno)
    End Function

    ''' <summary>
    ''' _filter reaches the DAL exactly as given.
    ''' </summary>
    Public Function RefundSearch(ByVal _filter As String) As DataTable
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.RefundSearch(_filter)
    End Function

    Public Function GetOPdaycloseRefAdvance(ByVal rfcslno As String, ByVal counter As String) As String
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.GetOPdaycloseRefAdvance(rfcslno, counter)
    End Function

    Public Function GetBLPHdayclose(ByVal rfcslno As String, ByVal counter As String) As String
        Dim _OpRefundDAL As New Cylaza.Sysatro.CAS.SqlDataLayer.OpRefundDAL()
        Return _OpRefundDAL.GetBLPHdayclose(rfcslno, counter)
    End Function

End Class
