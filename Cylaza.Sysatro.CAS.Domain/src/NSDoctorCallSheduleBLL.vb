' Forwards doctor call schedule saves and lookups to NSDoctorCallSheduleDAL, creating a new DAL
' object in every method. There are two SaveDoctorsCallShedule overloads: one takes a schedule
' list with date, department code and repeat count, the other a single call-details DTO. The
' compiler picks between them by argument types, and each maps to the DAL overload of the same
' shape.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSDoctorCallSheduleBLL


    ''' <summary>
    ''' RepeatDays is passed as given; no range check happens here.
    ''' </summary>
    Public Function SaveDoctorsCallShedule(ByVal _DoctorsSheduleList As List(Of NSDoctorCallSheduleDto),
                                           ByVal SheduleDate As DateTime, ByVal DepCode As String, ByVal RepeatDays As Integer) As Boolean
        Dim _NSDoctorCallSheduleDAL As New NSDoctorCallSheduleDAL
        Return _NSDoctorCallSheduleDAL.SaveDoctorsCallShedule(_DoctorsSheduleList, SheduleDate, DepCode, RepeatDays)
    End Function

    Public Function GetDoctorShedule(ByVal SheduleDate As DateTime, ByVal DepartmentCode As String) As DataTable
        Dim _NSDoctorCallSheduleDAL As New NSDoctorCallSheduleDAL
        Return _NSDoctorCallSheduleDAL.GetDoctorShedule(SheduleDate, DepartmentCode)
    End Function
    Public Function SaveDoctorsCallShedule(ByVal _DoctorsCallDetails As NSDoctorCallDetailsDto) As Boolean
        Dim _NSDoctorCallSheduleDAL As New NSDoctorCallSheduleDAL
        Return _NSDoctorCallSheduleDAL.SaveDoctorsCallShedule(_DoctorsCallDetails)
    End Function
    ''' <summary>
    ''' IPNO, Visit and CFrom default to empty strings and reach the DAL unchanged, along with the
    ''' date, codes and PTNO.
    ''' </summary>
    Public Function GetDoctorCalldetails(ByVal SheduleDate As DateTime, ByVal DepartmentCode As String, ByVal DoctorCode As String, ByVal PTNO As String,
                                         Optional ByVal IPNO As String = "", Optional ByVal Visit As String = "", Optional ByVal CFrom As String = "") As DataTable
        Dim _NSDoctorCallSheduleDAL As New NSDoctorCallSheduleDAL
        Return _NSDoctorCallSheduleDAL.GetDoctorCalldetails(SheduleDate, DepartmentCode, DoctorCode, PTNO, IPNO, Visit, CFrom)
    End Function
    Public Function GetDoctorCallStatus(ByVal sWord As String) As DataTable
        Dim _NSDoctorCallSheduleDAL As New NSDoctorCallSheduleDAL
        Return _NSDoctorCallSheduleDAL.GetDoctorCallStatus(sWord)
    End Function
End Class
