' Forwards doctor-wise call indication saves and date-range reads to a SqlDataLayer DAL and adds
' no logic of its own. Every call passes its arguments through unchanged and returns the DAL's
' result.
Imports Cylaza.Sysatro.CAS.Core

Public Class OPDoctorWiseCallIndicationBLL
    ''' <summary>
    ''' Created once per BLL object and shared by all three methods.
    ''' </summary>
    Private OPDoctorWiseCallIndicationDAL As New SqlDataLayer.OPDoctorWiseCallIndicationDAL

    Public Function SaveDoctorWiseCallIndication(ByVal ListDoctorWiseCallIndication As List(Of OPDoctorWiseCallIndicationDto), ByVal fromdate As Date, ByVal todate As Date) As Boolean
        Return OPDoctorWiseCallIndicationDAL.SaveDoctorWiseCallIndication(ListDoctorWiseCallIndication, fromdate, todate)
    End Function
    Public Function FillDate(ByVal fromdate As Date, ByVal todate As Date) As DataTable
        Return OPDoctorWiseCallIndicationDAL.FillDate(fromdate, todate)
    End Function
    Public Function loaddata(ByVal fromdate As Date, ByVal todate As Date) As DataTable
        Return OPDoctorWiseCallIndicationDAL.loaddata(fromdate, todate)
    End Function

End Class
