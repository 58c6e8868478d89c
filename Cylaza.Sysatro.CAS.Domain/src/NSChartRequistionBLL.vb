' Forwards chart requisition saves, outlet lookups and request checks to NSChartRequistionDAL,
' making a new DAL object in each method. Nothing is validated or changed here; every result is
' the DAL's DataTable or Boolean unmodified.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class NSChartRequistionBLL
    ''' <summary>
    ''' Calls SaveChartRerquistion, the DAL's own spelling, with the DTO and a mode that defaults to
    ''' an empty string.
    ''' </summary>
    Public Function SaveChartRequsition(ByVal NSChartRequistionDto As NSChartRequistionDto, Optional mode As String = "") As Boolean
        Dim _NSChartRequistion As New NSChartRequistionDAL
        Return _NSChartRequistion.SaveChartRerquistion(NSChartRequistionDto, mode)

    End Function
    Public Function LoadOutletDesc(ByVal OUCODE As String) As DataTable
        Dim _NSChartRequistion As New NSChartRequistionDAL
        Return _NSChartRequistion.LoadOutletDesc(OUCODE)
    End Function
    Public Function LoadChartOutDetails(ByVal ptno As String) As DataTable
        Dim _NSChartRequistion As New NSChartRequistionDAL
        Return _NSChartRequistion.LoadChartOutDetails(ptno)
    End Function
    ''' <summary>
    ''' slno defaults to an empty string when omitted.
    ''' </summary>
    Public Function CheckChartRequest(ByVal pt_no As String, Optional slno As String = "") As DataTable
        Dim _NSChartRequistion As New NSChartRequistionDAL
        Return _NSChartRequistion.CheckChartRequest(pt_no, slno)
    End Function
    ''' <summary>
    ''' Forwards to CheckChartRequestForEntry rather than CheckChartRequest; OuCode defaults to an
    ''' empty string.
    ''' </summary>
    Public Function CheckChartRequestEntry(ByVal pt_no As String, Optional ByVal OuCode As String = "") As DataTable
        Dim _NSChartRequistion As New NSChartRequistionDAL
        Return _NSChartRequistion.CheckChartRequestForEntry(pt_no, OuCode)
    End Function
    Public Function CheckOutlet(ByVal pt_no As String, Optional ByVal OuCode As String = "") As DataTable
        Dim _NSChartRequistion As New NSChartRequistionDAL
        Return _NSChartRequistion.CheckOutlet(pt_no, OuCode)
    End Function
    Public Function LoadOutletForEMR() As DataTable
        Dim _NSChartRequistion As New NSChartRequistionDAL
        Return _NSChartRequistion.LoadOutletForEMR()
    End Function
End Class
