' Relays spectacle prescription and eye examination saves and queries to SpectacleDAL, creating a
' new data-layer object in every method and keeping no state. Create alone checks its DTO first,
' requiring a non-blank patient number before anything reaches the data layer. Save, SaveEye,
' SaveStatus, SaveEyeExam and UpdateEyeExamination pass their input straight through. Read methods
' return the DataTable produced by SpectacleDAL. Optional string arguments, such as the caller and
' page origin, are forwarded unchanged for the data layer to interpret.
#Region "Imports"
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
#End Region
Public Class SpectacleBLL

    Public Function Create(ByVal _spDto As SpectacleDto, ByVal _opconsultDto As OpConsultDto, Optional _from As String = "", Optional _Pagefrom As String = "", Optional Type As String = "", Optional _IpConsultDto As IPConsultDto = Nothing) As Boolean
        Dim ObjDL As New SpectacleDAL
        ' AndAlso short-circuits, so ObjDL.Create runs only after IsValid passes. Since IsValid
        ' throws on failure, a blank patient number surfaces as an exception, not False. Otherwise
        ' the result is whatever the data layer reports.
        Return (IsValid(_spDto) AndAlso ObjDL.Create(_spDto, _opconsultDto, _from, _Pagefrom, Type, _IpConsultDto))
    End Function
    Public Function Save(ByVal _spDto As SpectacleDto, ByVal _opconsultDto As OpConsultDto, Optional _from As String = "", Optional _Pagefrom As String = "", Optional Type As String = "") As Boolean
        Dim ObjDL As New SpectacleDAL
        Return (ObjDL.Save(_spDto, _opconsultDto, _from, _Pagefrom, Type))
    End Function
    Public Function SaveEye(ByVal _spDto As SpectacleDto, ByVal _OpConsultDto As OpConsultDto, Optional _from As String = "", Optional _Pagefrom As String = "") As Boolean
        Dim ObjDL As New SpectacleDAL
        Return (ObjDL.SaveEye(_spDto, _OpConsultDto, _from, _Pagefrom))
        End Function
    ''' <summary>
    ''' The value is trimmed before testing, so a patient number made only of spaces counts as
    ''' blank. A Nothing ptno fails at Trim with a NullReferenceException rather than the message
    ''' below.
    ''' </summary>
    Private Function IsValid(ByVal _spDto As SpectacleDto) As Boolean
        If _spDto.ptno.Trim().Length = 0 Then
            Throw New Exception(
             "Patient Number cannot be blank.")
        End If
        Return True
    End Function
    Public Function GetSpectaclePrescription(Optional sFilter As String = "") As DataTable
        Dim ObjDl As New SpectacleDAL
        Dim dt As New DataTable
        ' The new DataTable created above is replaced by the data layer's result, so the caller
        ' receives whatever GetSpectaclePrescription returns.
        dt = ObjDl.GetSpectaclePrescription(sFilter)
        Return dt
    End Function
    Public Function GetEyeExamination(Optional sFilter As String = "", Optional CallFrom As String = "") As DataTable
        Dim ObjDl As New SpectacleDAL
        Dim dt As New DataTable
        dt = ObjDl.GetEyeExamination(sFilter, CallFrom)
        Return dt
    End Function
    Public Function GetSpectaclePrescriptionforprint(ByVal pt_no As String, ByVal vsc_slno As String, ByVal docode As String, Optional ByVal _Eyecode As Long = 0) As DataTable
        Dim ObjDl As New SpectacleDAL
        Dim dt As New DataTable
        dt = ObjDl.GetSpectaclePrescriptionforprint(pt_no, vsc_slno, docode, _Eyecode)
        Return dt
    End Function
    ''' <summary>
    ''' Used to get Request List
    ''' </summary>
    Public Function GetspectacleRequestList(ByVal ReqDateFrom As Date, ByVal ReqDateTo As Date, ByVal pendingStatus As String, ByVal BillStatus As String, ByVal DeliveryStatus As String, Optional ByRef _Mhcode As String = "") As DataTable
        Dim ObjDl As New SpectacleDAL
        Dim dt As New DataTable
        dt = ObjDl.GetspectacleRequestList(ReqDateFrom, ReqDateTo, pendingStatus, BillStatus, DeliveryStatus, _Mhcode)
        Return dt
    End Function
    ''' <summary>
    ''' Used to Get Consultation Vist Dates
    ''' </summary>
    ''' <param name="ipNo">Patient Number</param>
    Public Function GetVisitDates(ByVal Ptno As String, Optional DoCode As String = "", Optional ByVal ipNo As String = "") As DataTable
        Dim ObjDl As New SpectacleDAL
        Dim dt As New DataTable
        dt = ObjDl.GetVisitDates(Ptno, DoCode, ipNo)
        Return dt
    End Function
    ''' <summary>
    ''' The whole list goes to the data layer in one call with no per-item validation; an empty list
    ''' is forwarded as is.
    ''' </summary>
    Public Function SaveStatus(ByVal _spectacledto As List(Of SpectacleDto)) As Boolean
        Dim objdl As New SpectacleDAL
        Return (objdl.SaveStatus(_spectacledto))
    End Function
    ''' <summary>
    ''' For Followup Register
    ''' </summary>
    ''' <param name="_spDto">Speatacle Dto</param>
    Public Function SaveEyeExam(ByVal _spDto As Core.EyeExamination, ByVal _OpConsultDto As OpConsultDto, Optional _from As String = "", Optional _Pagefrom As String = "", Optional _IpConsultDto As IPConsultDto = Nothing) As Boolean
        Dim ObjDL As New SpectacleDAL
        Return (ObjDL.SaveEyeExam(_spDto, _OpConsultDto, _from, _Pagefrom, _IpConsultDto))
    End Function
    Public Function UpdateEyeExamination(ByVal _spDto As Core.EyeExamination, ByVal _OpConsultDto As OpConsultDto, Optional _from As String = "", Optional _Pagefrom As String = "") As Boolean
        Dim ObjDL As New SpectacleDAL
        Return (ObjDL.UpdateEyeExamination(_spDto, _OpConsultDto, _from, _Pagefrom))
    End Function
End Class
