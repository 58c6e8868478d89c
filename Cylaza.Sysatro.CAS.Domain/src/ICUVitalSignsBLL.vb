' Handles ICU charting data, such as vital signs, ventilator and neurological entries, drains,
' medications and intake/output, as thin pass-throughs to ICUVitalSignsDAL. Every method creates a
' new ICUVitalSignsDAL, forwards its arguments in the same order and returns the DAL's result
' unchanged. Nothing is validated or transformed here, and no state is kept between calls, so the
' methods can be called in any order. Save methods report a Boolean, and Get methods return a
' DataTable filtered by the IPNo and/or PT_NO identifiers and by dates.
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class ICUVitalSignsBLL
    ''' <summary>
    ''' The whole list goes to the DAL in one call, so how the rows are written together is decided
    ''' there. When the caller omits DataFrom, "N" is sent.
    ''' </summary>
    Public Function SaveNSVitalSigns(ByVal vitalDto As List(Of ICUVitalSignsDto), Optional ByVal DataFrom As String = "N") As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveNSVitalSigns(vitalDto, DataFrom)
    End Function

    ''' <summary>
    ''' Only IPNo and the date range are forwarded, with no PT_NO filter, unlike most of the later
    ''' getters.
    ''' </summary>
    Public Function GetVitalSigns(ByVal IPNo As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetVitalSigns(IPNo, FromDate, ToDate)
    End Function

    Public Function SaveICUVentilator(ByVal _ventilatorDto As ICUVentilatorAbbsdto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUVentilator(_ventilatorDto)
    End Function
    ''' <summary>
    ''' This calls the DAL method GetICUVentilator, not a method named GetVentilator, so search for
    ''' that name when tracing the query.
    ''' </summary>
    Public Function GetVentilator(ByVal IPNo As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetICUVentilator(IPNo, FromDate, ToDate)
    End Function

    ''' <summary>
    ''' Keyed by PTNO alone rather than IPNo, with the same date range.
    ''' </summary>
    Public Function GetLabresults(ByVal PTNO As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetLabResults(PTNO, FromDate, ToDate)
    End Function
    Public Function GetDiabeticInformation(ByVal IP_NO As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetDiabeticInformation(IP_NO, FromDate, ToDate)
    End Function

    ''' <summary>
    ''' Each section's save takes one DTO and hands back the DAL's Boolean as is. Nothing here
    ''' catches exceptions, so a DAL failure reaches the caller directly.
    ''' </summary>
    Public Function SaveICUNueorological(ByVal _NuerologicalDto As ICUNuerologicaldto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUNueorological(_NuerologicalDto)
    End Function

    Public Function GetICUNueorological(ByVal IPNo As String, ByVal PT_NO As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetICUNueorological(IPNo, PT_NO, FromDate, ToDate)
    End Function

    Public Function SaveCardioVascular(ByVal _CardiovuscularDto As ICUCardioVasculardto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveCardioVascular(_CardiovuscularDto)
    End Function

    Public Function GetCardioVascular(ByVal IPNo As String, ByVal PT_NO As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetCardioVascular(IPNo, PT_NO, FromDate, ToDate)
    End Function

    Public Function SaveDrain(ByVal _IcuDrainDto As ICUDraindto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveDrain(_IcuDrainDto)
    End Function

    Public Function GetDrain(ByVal IPNo As String, ByVal PT_NO As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetDrain(IPNo, PT_NO, FromDate, ToDate)
    End Function

    Public Function SaveICUSuction(ByVal _NuerologicalDto As ICUSuctondto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUSuction(_NuerologicalDto)
    End Function

    Public Function GetICUSuction(ByVal IPNo As String, ByVal PT_NO As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetICUSuction(IPNo, PT_NO, FromDate, ToDate)
    End Function
    Public Function SaveICUInvasiveLine(ByVal _InvasiveDto As ICUInvasivelinesdto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUInvasiveLine(_InvasiveDto)
    End Function

    ''' <summary>
    ''' Only FromDate is forwarded, with no ToDate, so the DAL gets a single date instead of a
    ''' range. The name also lacks the Get prefix used by the neighbouring getters.
    ''' </summary>
    Public Function ICUInvasiveLine(ByVal IPNo As String, ByVal PT_NO As String, ByVal FromDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.ICUInvasiveLine(IPNo, PT_NO, FromDate)
    End Function

    Public Function SaveICUCardio(ByVal _InvasiveDto As ICUCardioto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUCardio(_InvasiveDto)
    End Function

    Public Function GetICUCardio(ByVal IPNo As String, ByVal PT_NO As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetICUCardio(IPNo, PT_NO, FromDate, ToDate)
    End Function

    Public Function SaveICUChecklist(ByVal _ChecklistDto As ICUChecklistDto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUChecklist(_ChecklistDto)
    End Function

    ''' <summary>
    ''' Like ICUInvasiveLine, this filters on one FromDate only.
    ''' </summary>
    Public Function GetICUChecklist(ByVal IPNo As String, ByVal PT_NO As String, ByVal FromDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetICUChecklist(IPNo, PT_NO, FromDate)
    End Function
    ''' <summary>
    ''' The whole medication list is sent to the DAL in a single call.
    ''' </summary>
    Public Function SaveICUMedications(ByVal _Medicationlist As List(Of ICUMedicationDto)) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUMedications(_Medicationlist)
    End Function

    Public Function GetICUMedications(ByVal IPNo As String, ByVal PT_NO As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetICUMedications(IPNo, PT_NO, FromDate, ToDate)
    End Function

    ''' <summary>
    ''' The detail rows and the summary DTO travel together in one DAL call, so the caller must
    ''' build both before saving. The summary is not computed here from the list.
    ''' </summary>
    Public Function SaveICUIntakeOutput(ByVal _Intakelist As List(Of ICUIntakeOutputDto), ByVal _InoutSum As ICUInOutSumDto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUIntakeOutput(_Intakelist, _InoutSum)
    End Function

    ''' <summary>
    ''' DateTime and Date are the same type in Visual Basic, so any time-of-day part of FromDate and
    ''' ToDate reaches the DAL as given.
    ''' </summary>
    Public Function GetICUIntake(ByVal IPNo As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetICUIntake(IPNo, FromDate, ToDate)
    End Function

    ''' <summary>
    ''' The dictionary is forwarded untouched, and which keys the query reads is left to
    ''' ICUVitalSignsDAL.
    ''' </summary>
    Public Function ICUOtherItemCode(ByVal paramData As Dictionary(Of String, String)) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.ICUOtherItemCode(paramData)
    End Function

    ''' <summary>
    ''' Soft diet and ETT have save methods only; this class has no matching getter for either.
    ''' </summary>
    Public Function SaveICUSoftDiet(ByVal _SoftDiettDto As ICUSoftDietdto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUSoftDiet(_SoftDiettDto)
    End Function
    Public Function SaveICUETT(ByVal _ETTDto As ICUETTdto) As Boolean
        Dim objDal As New ICUVitalSignsDAL()
        Return objDal.SaveICUETT(_ETTDto)
    End Function

    ''' <summary>
    ''' The argument order is PTNO then IPNo, the reverse of the other two-identifier getters.
    ''' Swapping them at a call site still compiles because both are strings.
    ''' </summary>
    Public Function GetPainAssessment(ByVal PTNO As String, ByVal IPNo As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.GetPainAssessment(PTNO, IPNo, FromDate, ToDate)
    End Function

    Public Function SaveICUConditionSave(ByVal _ClinicalConditionDto As ICUClinicalConditiondto) As Boolean
        Dim objDAL As New ICUVitalSignsDAL()
        Return objDAL.SaveICUConditionSave(_ClinicalConditionDto)
    End Function
End Class
