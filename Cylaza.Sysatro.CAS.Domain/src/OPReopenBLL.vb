' Hands patient visit-reopen requests straight to OPReopenDAL and returns its results unchanged.
' Each method builds its own data-layer object, and the class keeps no fields.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Public Class OPReopenBLL
    Public Function GetVisitCloseList(ByVal PtNo As String) As DataTable
        Dim OPReopenDAL As New SqlDataLayer.OPReopenDAL
        Return OPReopenDAL.GetVisitCloseList(PtNo)

    End Function

    Public Function GetBillstatus(ByVal docode As String, ByVal vscslno As String) As DataTable
        Dim OPReopenDAL As New SqlDataLayer.OPReopenDAL
        Return OPReopenDAL.GetBillstatus(docode, vscslno)

    End Function

    ''' <summary>
    ''' reopendate arrives as a String and is not parsed here, so any format check is left to the
    ''' data layer. The Boolean is whatever SaveReopenEntry returns.
    ''' </summary>
    Public Function SaveReopenEntry(ByVal docode As String, ByVal vscslno As String, _
                             ByVal reopendate As String, ByVal OPVisitReopenDto As VisitDto) As Boolean
        Dim OPReopenDAL As New SqlDataLayer.OPReopenDAL
        Return OPReopenDAL.SaveReopenEntry(docode, vscslno, reopendate, OPVisitReopenDto)

    End Function
End Class
