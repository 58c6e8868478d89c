' Forwards delivery registration work to DeliveryEntryDAL, creating a fresh DAL object in every
' method. Save and Update pass the delivery header together with its lists of nurses and doctors
' in a single call, leaving any handling of those rows to the DAL. The remaining methods return
' lookup tables or a name string unchanged.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class DeliveryEntryBLL
    ''' <summary>
    ''' The header DTO and both lists are handed over as they are, so empty lists reach the DAL
    ''' without any check here.
    ''' </summary>
    Public Function Save(ByVal _deliveryreg As DeliveryDto, ByVal _delregnurse As List(Of DelregNurseDto), ByVal _delregdoctr As List(Of DelregDoctorDto)) As Boolean
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.Save(_deliveryreg, _delregnurse, _delregdoctr)
    End Function
    Public Function Update(ByVal _deliveryreg As DeliveryDto, ByVal _delregnurse As List(Of DelregNurseDto), ByVal _delregdoctr As List(Of DelregDoctorDto)) As Boolean
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.Update(_deliveryreg, _delregnurse, _delregdoctr)
    End Function
    Public Function Delete(ByVal drslno As String) As Boolean
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.Delete(drslno)
    End Function
    Public Function GetDeliveryDetails(ByVal docode As String, ByVal ipno As String, ByVal ptno As String) As DataTable
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.GetDeliveryDetails(docode, ipno, ptno)
    End Function
    Public Function GetNurseNames(ByVal drslno As String) As DataTable
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.GetNurseNames(drslno)
    End Function
    ''' <summary>
    ''' The filter defaults to an empty string, which is forwarded unchanged; the same holds for the
    ''' delivery type and unit lists.
    ''' </summary>
    Public Function GetAnesthesiaType(Optional ByVal sfilter As String = "") As DataTable
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.GetAnesthesiaType(sfilter)
    End Function
    Public Function GetDeliveryType(Optional ByVal sfilter As String = "") As DataTable
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.GetDeliveryType(sfilter)
    End Function

    Public Function GetUnits(Optional ByVal sfilter As String = "") As DataTable
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.GetUnits(sfilter)
    End Function
    Public Function GetDoctorNames(ByVal drslno As String) As DataTable
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.GetDoctorNames(drslno)
    End Function
    ''' <summary>
    ''' Returns the DAL's String directly instead of a table.
    ''' </summary>
    Public Function GetdoctorNamebyid(ByVal docode As String) As String
        Dim _deliverydal As New DeliveryEntryDAL
        Return _deliverydal.GetdoctorNamebyid(docode)
    End Function
End Class
