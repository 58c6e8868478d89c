' Acts as the outpatient registration layer over CANewRegistrationDAL. Each public method creates
' a new DAL instance and returns its DataTable, String, Integer or Boolean unchanged, so the class
' keeps no state between calls. The two visit saves, SaveVisit and SaveRevisit, first pass the
' visit and patient DTOs through ValidateDto. ValidateDto turns Nothing strings into empty strings
' and doubles each single quote. Only after that are the DTOs handed on with the billing lists and
' the receipt. The quote rewrite is not idempotent, so values that go through it twice have their
' quotes doubled twice.
Imports System
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class CANewRegistrationBLL
    Public Function GeneratePatientNo(ByVal _OpCntCode As String) As String
        Dim _NewRegDAL As New CANewRegistrationDAL
        Return _NewRegDAL.GeneratePatientNo(_OpCntCode)
    End Function

    Public Function GetDoctors(Optional ByVal searchVal As String = "", Optional ByVal _callFrom As String = "") As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetDoctors(searchVal, _callFrom)
    End Function
    Public Function GetDoctorsession(ByVal docode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetDoctorsession(docode, searchVal)
    End Function
    Public Function GetDoctorsConsultingRoom(ByVal do_date As String, ByVal opdccode As String, Optional ByVal searchval As String = "", Optional ByVal do_code As String = "") As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetDoctorsConsultingRoom(do_date, opdccode, searchval, do_code)
    End Function

    Public Function GetDoctorFeeForRenewal(ByVal docode As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetDoctorFeeForRenewal(docode)
    End Function
    ''' <summary>
    ''' This method makes no decision itself. It returns the DataTable for the given date, doctor,
    ''' session code, token, patient and hospital code, and leaves judging the rows to the caller.
    ''' </summary>
    Public Function CheckTokenDuplicate(ByVal p_date As DateTime, ByVal p_docode As String, ByVal p_cscode As String, ByVal p_token As Integer, ByVal p_ptno As String, ByVal p_mhcode As String) As DataTable
        Dim objCanewReg As New CANewRegistrationDAL
        Return objCanewReg.CheckTokenDuplicate(p_date, p_docode, p_cscode, p_token, p_ptno, p_mhcode)
    End Function

    Public Function GetOPFeeDetails(ByVal mhcode As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetOPFeeDetails(mhcode)
    End Function
    Public Function GetPatientRegistrationDetails() As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetPatientRegistrationDetails()
    End Function
    Public Function CheckTokenorTime() As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckTokenorTime()
    End Function
    Public Function Checkvisitstatus(ByVal docode As String, ByVal ptno As String, ByVal hocode As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.Checkvisitstatus(docode, ptno, hocode)
    End Function
    Public Function GetSalutationForRegistration(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetSalutationForRegistration(sFilterConditions)
    End Function
    Public Function GetDoctorSessionDetails(ByVal p_docode As String, ByVal p_cscode As String, ByVal p_date As Date, ByVal p_mhcode As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetDoctorSessionDetails(p_docode, p_cscode, p_date, p_mhcode)
    End Function
    Public Function CheckVisit(ByVal ptno As String, ByVal docode As String, ByVal cscode As String, ByVal vsddate As Date, ByVal mhcode As String) As Integer
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckVisit(ptno, docode, cscode, vsddate, mhcode)
    End Function

    Public Function GetPatientCode(ByVal opdccode As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetPatientCode(opdccode)
    End Function
    Public Function GetRegType() As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetRegType()
    End Function

    ''' <summary>
    ''' NewRegistration, both billing lists and the receipt are handed to the data layer as
    ''' received. Only the visit and patient DTOs are rewritten first by ValidateDto.
    ''' </summary>
    Public Function SaveVisit(ByVal _visitDto As CANewRegVisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As CANewRegPatientDto, ByVal _ListBilling As List(Of CANewRegReceiptDto), ByVal _receipt As CANewRegReceiptDto, ByVal _ListVisitBilling As List(Of CANewRegReceiptDto)) As Boolean
        Dim oCANewRegDAL As New CANewRegistrationDAL
        ' The rewritten object is assigned back before the save. For example, "Children's Ward" is
        ' sent as "Children''s Ward".
        _visitDto = ValidateDto(_visitDto)
        _patientDto = ValidateDto(_patientDto)
       
        Return oCANewRegDAL.SaveVisit(_visitDto, NewRegistration, _patientDto, _ListBilling, _receipt, _ListVisitBilling)


    End Function
    ''' <summary>
    ''' Replace '('qoute') invalid qoute in sql query
    ''' </summary>
    ''' <param name="_dto">base dto object</param>
    ''' <returns>amended teh dto object</returns>
    ''' <remarks></remarks>
    Private Function ValidateDto(ByVal _dto As DTO) As DTO
        ' Works by reflection on the runtime type rather than on DTO. String properties declared
        ' on CANewRegVisitDto or CANewRegPatientDto are therefore covered without being named
        ' here.
        Dim Properties() As System.Reflection.PropertyInfo
        Dim pi As System.Reflection.PropertyInfo
        ' GetProperties() with no arguments returns only public properties, so non-public string
        ' members are left untouched.
        Properties = _dto.GetType().GetProperties()
        For Each pi In Properties
            ' Only readable String properties are changed; dates, numbers and other types pass
            ' through as they are. Each matching property is also written back, so it needs a
            ' setter or SetValue throws.
            If pi.CanRead AndAlso pi.PropertyType = GetType(String) Then
                ' A Nothing string becomes "", so after this pass none of these properties holds
                ' Nothing.
                If IsNothing(pi.GetValue(_dto, Nothing)) Then
                    pi.SetValue(_dto, "", Nothing)
                Else
                    ' Each single quote is doubled: "Children's Ward" becomes "Children''s Ward".
                    ' A second pass over the same value would give "Children''''s Ward".
                    pi.SetValue(_dto, pi.GetValue(_dto, Nothing).ToString().Replace("'", "''"), Nothing)
                End If
            End If
        Next
        ' Returns the object it was given, after changing its properties.
        Return _dto
    End Function

    Public Function Getportalsettings(ByVal mhcode As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.Getportalsettings(mhcode)
    End Function
    Public Function GetVisitNoForRenewal(ByVal mhcode As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetVisitNoForRenewal(mhcode)
    End Function
    Public Function CheckValidOpNumber(ByVal Pt_No As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckValidOpNumber(Pt_No)
    End Function
    Public Function CheckDeathOfPatient(ByVal Pt_No As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckDeathOfPatient(Pt_No)
    End Function
    Public Function CheckBlockPatient(ByVal Pt_No As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckBlockPatient(Pt_No)
    End Function
    ''' <summary>
    ''' The data layer's third argument is fixed to an empty string here, so callers of this method
    ''' cannot supply it.
    ''' </summary>
    Public Function Getvisitkeydetails(ByVal PatientNo As String, ByVal HospitalCode As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.Getvisitkeydetails(PatientNo, HospitalCode, "")
    End Function
    Public Function CheckPharmacyDuePatient(ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckPharmacyDuePatient(Pt_No, mhcode)
    End Function
    Public Function CheckPatientFee(ByVal Pt_code As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckPatientFee(Pt_code)
    End Function
    Public Function CheckAdvanceBookingOfPatient(ByVal patientDate As DateTime, ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckAdvanceBookingOfPatient(patientDate, Pt_No, mhcode)
    End Function
    Public Function CheckRenewalOfPatient(ByVal p_renw As Date, ByVal p_today As Date, ByVal period As Integer, ByVal p_type As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.CheckRenewalOfPatient(p_renw, p_today, period, p_type)
    End Function
    ''' <summary>
    ''' Unlike SaveVisit, this takes no NewRegistration flag. SaveStatus is ByRef, defaults to "N"
    ''' and is handed to the data layer. A caller that passes its own variable sees whatever value
    ''' it holds once that call returns; a caller that omits it cannot read any result.
    ''' </summary>
    Public Function SaveRevisit(ByVal _visitDto As CANewRegVisitDto, ByVal _patientDto As CANewRegPatientDto, ByVal _ListBilling As List(Of CANewRegReceiptDto), ByVal _receipt As CANewRegReceiptDto, ByVal _ListVisitBilling As List(Of CANewRegReceiptDto), Optional ByRef SaveStatus As String = "N") As Boolean
        Dim oCANewRegDAL As New CANewRegistrationDAL
        ' Applies the same quote doubling as SaveVisit, so DTOs already run through ValidateDto
        ' would have their quotes doubled again here.
        _visitDto = ValidateDto(_visitDto)
        _patientDto = ValidateDto(_patientDto)
        Return oCANewRegDAL.SaveRevisit(_visitDto, _patientDto, _ListBilling, _receipt, _ListVisitBilling, SaveStatus)
    End Function
    Public Function GetReceiptNoFromMastForRenewal(ByVal ptno As String, ByVal mhcode As String, ByVal countercode As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetReceiptNoFromMastForRenewal(ptno, mhcode, countercode)
    End Function
    Public Function GetVisitDetailsForRevisit(ByVal vscslno As String) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetVisitDetailsForRevisit(vscslno)
    End Function
    Public Function GetPtCode(ByVal _OpdcCode As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetPtCode(_OpdcCode)

    End Function
    ''' <summary>
    ''' _CrsDate is ByRef and goes on to the data layer, so the caller's Integer holds whatever
    ''' value it has after that call returns.
    ''' </summary>
    Public Function GetCrsVisitRefDoc(ByVal _ptno As String, ByRef _CrsDate As Integer) As DataTable
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GetCrsVisitRefDoc(_ptno, _CrsDate)
    End Function

    ''' <summary>
    ''' Field, table and condition strings reach the data layer unchanged. The condition defaults to
    ''' "" and _ClncUser defaults to "N".
    ''' </summary>
    Public Function GetSpField(ByVal _strField As String, ByVal _strTable As String, Optional ByVal _strCondition As String = "", Optional ByVal _ClncUser As String = "N") As String
        Dim _NewRegDAL As New CANewRegistrationDAL
        Return _NewRegDAL.GetSpField(_strField, _strTable, _strCondition, _ClncUser)
    End Function
    ''' <summary>
    ''' The patient DTO reaches the data layer as received, because ValidateDto is not applied here
    ''' as it is in SaveVisit and SaveRevisit.
    ''' </summary>
    Public Function UpdatePatDemography(ByVal _patientDto As CANewRegPatientDto) As Boolean
        Dim _NewRegDAL As New CANewRegistrationDAL
        Return _NewRegDAL.UpdatePatDemography(_patientDto)
    End Function
    Public Function Getactfeedetailscount(ByVal ptno As String, ByVal docode As String, ByVal mhcode As String, ByVal currentdate As DateTime) As Integer
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.Getactfeedetailscount(ptno, docode, mhcode, currentdate)
    End Function
    ''' <summary>
    ''' Takes the period as a Decimal, whereas CheckRenewalOfPatient takes an Integer. Both methods
    ''' return the data layer's String unchanged.
    ''' </summary>
    Public Function GettingRenewalDate(ByVal p_renw As Date, ByVal p_today As Date, ByVal p_period As Decimal, ByVal p_type As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.GettingRenewalDate(p_renw, p_today, p_period, p_type)
    End Function
    Public Function ChekSalutaionGenderMatch(ByVal SaCode As String, ByVal Sextype As String) As String
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.ChekSalutaionGenderMatch(SaCode, Sextype)
    End Function
    Public Function InsertSalutation() As Boolean
        Dim oCANewRegDAL As New CANewRegistrationDAL
        Return oCANewRegDAL.InsertSalutation()
    End Function
    Public Function GetCrossConsultationDetails(ByVal VSCSLNO As String, ByVal ptno As String, ByVal mhcode As String) As DataTable
        Dim Dl As New CANewRegistrationDAL
        Return Dl.GetCrossConsultationDetails(VSCSLNO, ptno, mhcode)
    End Function
End Class
