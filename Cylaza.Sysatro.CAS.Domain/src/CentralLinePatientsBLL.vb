' Forwards central-line patient saves and loads to a new CentralLinePatientsDAL per call and
' returns its Boolean or DataTable result unchanged.
Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class CentralLinePatientsBLL
    Public Function SaveCentralLinePatientDetails(ByVal _centralLineDTO As CentralLinePatientsDto, ByVal _ListCentralPatients As List(Of CentralLinePatientsDto)) As Boolean
        Dim CeedDAL As New CentralLinePatientsDAL
        Return CeedDAL.SaveCentralLinePatientDetails(_centralLineDTO, _ListCentralPatients)
    End Function

    ''' <summary>
    ''' Form defaults to an empty string and is passed through unaltered as the third argument.
    ''' </summary>
    Public Function LoadCentralLinePatientDetails(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal Form As String = "") As DataTable
        Dim CeedDAL As New CentralLinePatientsDAL
        Return CeedDAL.LoadCentralLinePatientDetails(PtNo, IpNo, Form)
    End Function

End Class
