' Passes admission requisition reads and updates straight to one CAAdmissionReqDAL. That DAL is
' created in the constructor and kept for the object's lifetime, so both calls on an instance
' share it.
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CAAdmissionReqBLL
    Dim _CAAdmissionReqDAL As CAAdmissionReqDAL


    Public Sub New()

        _CAAdmissionReqDAL = New CAAdmissionReqDAL

    End Sub

    Public Function GetAdmissionRequisition(ByVal HoCode As String) As DataTable
        Return _CAAdmissionReqDAL.GetAdmissionRequisition(HoCode)
    End Function
    Public Function UpdateAdmissionRequisition(ByVal List As List(Of AdmissionRequisitionDto)) As Boolean

        Return _CAAdmissionReqDAL.UpdateAdmissionRequisition(List)

    End Function


End Class
