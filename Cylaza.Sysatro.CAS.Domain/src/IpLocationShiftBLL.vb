' Routes inpatient location-shift list, save, update and delete requests through one
' IpLocationShiftDAL, which each IpLocationShiftBLL object creates and shares across its calls.
' Every method takes an IpLocationShiftDto and returns the DAL's result unchanged.
Option Explicit On

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class IpLocationShiftBLL
    Dim _IpLocShiftDAL As New IpLocationShiftDAL

    Public Function GetAllLocation(ByVal _ipShiftDto As IpLocationShiftDto) As DataTable
        Return _IpLocShiftDAL.GetAllLocation(_ipShiftDto)
    End Function

    Public Function SaveLocation(ByVal _ipShiftDto As IpLocationShiftDto) As Boolean
        Return _IpLocShiftDAL.SaveLocation(_ipShiftDto)
    End Function

    Public Function UpdateLocation(ByVal _ipShiftDto As IpLocationShiftDto) As Boolean
        Return _IpLocShiftDAL.UpdateLocation(_ipShiftDto)
    End Function

    Public Function DeleteLocation(ByVal _ipShiftDto As IpLocationShiftDto) As Boolean
        Return _IpLocShiftDAL.DeleteLocation(_ipShiftDto)
    End Function

End Class
