' Validates patient fields and passes patient reads and writes through to the data layer's
' PatientDAL. IsValid trims each string field and throws on the first rule it breaks.
' GetPatientById, LoadPassportDetails and GetPatientRelations reject a blank patient id before
' reaching the data layer. Every other method builds a new PatientDAL and returns that call's
' result unchanged. The class has no fields, so calls share no state. The save methods do not call
' IsValid, so a caller that wants the length limits must run IsValid first.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
''' <summary>
''' With no fields, any instance behaves like any other, and each PatientDAL lives only for the
''' single call that creates it.
''' </summary>
Public Class PatientBLL
	''' <summary>
	''' Checks if Patient details are valid
	''' </summary>
	''' <param name="ptDto"></param>
	Public Function IsValid(ByVal ptDto As PatientDto) As Boolean
		'Check if Patient No exceeds char length of PtNo field
		If ptDto.PtNo.Trim().Length > 10 Then
			' Each field is trimmed before it is measured, so surrounding spaces never count: "
			' AB123  " measures 5 and passes. A 12-character number throws "Patient Number length
			' exceeds [12] the limit of 10 characters." The method returns True or throws, and the
			' checks run in this field order, so only the first broken rule is reported. Every
			' property read here must be non-Nothing, because Trim on Nothing raises
			' NullReferenceException before any message is built.
			Throw New Exception("Patient Number length exceeds [" & ptDto.PtNo.Trim().Length & "] the limit of 10 characters.")
		End If
		' The full name has its own 100-character limit, and nothing here checks that it agrees
		' with the first, middle and last names.
		If ptDto.PtFullName.Trim().Length > 100 Then
			Throw New Exception("Full Name length exceeds [" & ptDto.PtFullName.Trim().Length & "] the limit of 100 characters.")
		End If
		' First name is the only required field. A value made only of spaces trims to length 0 and
		' is rejected here, before the 35-character limit is tested.
		If ptDto.PtFirstName.Trim().Length = 0 Then
			Throw New Exception("First Name cannot be blank.")
		End If
		If ptDto.PtFirstName.Trim().Length > 35 Then
			Throw New Exception("First Name length exceeds [" & ptDto.PtFirstName.Trim().Length & "] the limit of 35 characters.")
		End If
		If ptDto.PtFirstName.Trim().Length = 0 Then
			Throw New Exception("First Name cannot be blank.")
		End If
		' Middle and last names may be empty; only their upper limits apply.
		If ptDto.PtMiddleName.Trim().Length > 30 Then
			Throw New Exception("Middle Name length exceeds [" & ptDto.PtMiddleName.Trim().Length & "] the limit of 30 characters.")
		End If
		If ptDto.PtLastName.Trim().Length > 35 Then
			Throw New Exception("Last Name length exceeds [" & ptDto.PtLastName.Trim().Length & "] the limit of 35 characters.")
		End If
		' Gender may be empty or one character after trimming, and the character itself is not
		' compared against any set of codes.
		If ptDto.PtGender.Trim().Length > 1 Then
			Throw New Exception("Gender length exceeds [" & ptDto.PtGender.Trim().Length & "] the limit of 1 charactor.")
		End If
		' All four address lines share the 50-character limit but are checked separately, so the
		' message names the line that is too long.
		If ptDto.PtAddress1.Trim().Length > 50 Then
			Throw New Exception("Address1 length exceeds [" & ptDto.PtAddress1.Trim().Length & "] the limit of 50 characters.")
		End If
		If ptDto.PtAddress2.Trim().Length > 50 Then
			Throw New Exception("Address2 length exceeds [" & ptDto.PtAddress2.Trim().Length & "] the limit of 50 characters.")
		End If
		If ptDto.PtAddress3.Trim().Length > 50 Then
			Throw New Exception("Address3 length exceeds [" & ptDto.PtAddress3.Trim().Length & "] the limit of 50 characters.")
		End If
		If ptDto.PtAddress4.Trim().Length > 50 Then
			Throw New Exception("Address4 length exceeds [" & ptDto.PtAddress4.Trim().Length & "] the limit of 50 characters.")
		End If
		' Only the length of the pin code is limited; letters or punctuation within 6 characters
		' pass.
		If ptDto.PtPinCode.Trim().Length > 6 Then
			Throw New Exception("PinCode length exceeds [" & ptDto.PtPinCode.Trim().Length & "] the limit of 6 characters.")
		End If
		' Phone (20) and mobile (25) are limited separately, neither is required, and their
		' characters are not checked.
		If ptDto.PtPhone.Trim().Length > 20 Then
			Throw New Exception("Phone length exceeds [" & ptDto.PtPhone.Trim().Length & "] the limit of 20 characters.")
		End If
		If ptDto.PtMobile.Trim().Length > 25 Then
			Throw New Exception("Mobile Number length exceeds [" & ptDto.PtMobile.Trim().Length & "] the limit of 25 characters.")
		End If
		' Only the length of the e-mail is checked, not its format.
		If ptDto.PtEmail.Trim().Length > 70 Then
			Throw New Exception("E-mail length exceeds [" & ptDto.PtEmail.Trim().Length & "] the limit of 70 characters.")
		End If
		' Service number and civil card number each allow 15 characters after trimming.
		If ptDto.PtServiceNo.Trim().Length > 15 Then
			Throw New Exception("Service Number length exceeds [" & ptDto.PtServiceNo.Trim().Length & "] the limit of 15 characters.")
		End If
		If ptDto.PtCivilCardNo.Trim().Length > 15 Then
			Throw New Exception("Civil Card Number length exceeds [" & ptDto.PtCivilCardNo.Trim().Length & "] the limit of 15 characters.")
		End If
		' PtPhoto is checked as text, like the other fields, with a 20-character limit.
		If ptDto.PtPhoto.Trim().Length > 20 Then
			Throw New Exception("Photo length exceeds [" & ptDto.PtPhoto.Trim().Length & "] the limit of 20 characters.")
		End If
		' Reached only when every check above has passed.
		Return True
	End Function

	'''<summary>
	'''  Get Patient List
	'''</summary>
	'''<param name="_Criteria"></param>
	Public Function Retrieve(ByVal _Criteria As Core.Criteria) As IEnumerable(Of PatientDto)
		' Makes the same DAL call as GetPatient, so both return the same sequence for the same
		' criteria.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatient(_Criteria)
	End Function


    ''' <summary>
    ''' Patient Number convert(Add Padding number)
    ''' </summary>
    ''' <param name="PatientNo"></param>
    ''' <remarks>Patient Number convertion for save patient number with padding character to database</remarks>
    Public Function PatientNumberConvert(ByVal PatientNo As String) As String
        ' The DAL's second argument is fixed to an empty string here, so callers of this wrapper
        ' cannot set it.
        Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
        Return _PatientDAL.PatientNumberConvert(PatientNo, "")

    End Function
	'''<summary>
	'''  Get Patient List
	'''</summary>
	''' <returns>DataTable</returns>
	Public Function RetrieveAsDt() As DataTable
		' The overload with no parameters, which calls the DAL's parameterless GetPatientAsDt.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientAsDt()
	End Function

    ''' <summary>
    ''' Get Patient List
    ''' </summary>
    ''' <param name="_Criteria"></param>
    ''' <param name="DoctorCode"></param>
    ''' <param name="in_code"></param>
    Public Function RetrieveAsDt(ByVal _Criteria As Core.Criteria, Optional ByVal DoctorCode As String = "", Optional ByVal in_code As String = "") As DataTable
        ' When DoctorCode and in_code are omitted, they reach the DAL as empty strings, not as
        ' Nothing.
        Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
        Return _PatientDAL.GetPatientAsDt(_Criteria, DoctorCode, in_code)
    End Function
#Region "Retrieve Data as Pagination Data Table"
    ''' <summary>
    ''' To Get data as Data table in Page Wise
    ''' </summary>
    ''' <param name="_Criteria"></param>
    ''' <param name="DoctorCode"></param>
    ''' <param name="pagenum"></param>
    ''' <param name="pageSize"></param>
    Public Function RetrieveAsPaginationDt(ByVal _Criteria As Core.Criteria, Optional ByVal DoctorCode As String = "", Optional ByVal pagenum As Integer = 0, Optional ByVal pageSize As Integer = 25) As DataTable
        ' pagenum and pageSize go to the DAL unchanged, with defaults 0 and 25. No range check
        ' happens here, so a negative page or a zero size reaches the DAL as given.
        Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
        Return _PatientDAL.GetPatientAsDtPagination(_Criteria, DoctorCode, pagenum, pageSize)
    End Function
#End Region

	''' <summary>
	''' Get Patient by sPtNo
	''' </summary>
	''' <param name="PatientId"></param>
	''' <param name="type"></param>
	Public Function GetPatientById(ByVal PatientId As String, Optional ByVal type As String = "", Optional ByVal IPNO As String = "", Optional VisitNo As String = "", Optional ByVal DoCode As String = "") As DataTable
		' VB string comparison treats Nothing as equal to "", so both throw "Patient Id cannot be
		' blank." before any DAL is built. An id made only of spaces is not blank to this test and
		' passes. The four optional arguments are forwarded as given.
		If PatientId <> "" Then
			Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
			Return _PatientDAL.GetPatientById(PatientId, type, IPNO, VisitNo, DoCode)
		Else
			Throw New Exception("Patient Id cannot be blank.")
		End If
	End Function


	''' <summary>
	''' Load Passport Details for the Specified PtNo
	''' </summary>
	''' <param name="PatientId"></param>
	Public Function LoadPassportDetails(ByVal PatientId As String) As DataTable
		' Uses the same blank-id guard as GetPatientById: Nothing or "" throws, while spaces pass.
		If PatientId <> "" Then
			Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
			Return _PatientDAL.LoadPassportDetails(PatientId)
		Else
			Throw New Exception("Patient Id cannot be blank.")
		End If
	End Function

	''' <summary>
	''' Get Patient Relation data provided with Patient Number or else returns all Relations
	''' </summary>
	''' <param name="PatientId"></param>
	Public Function GetPatientRelations(ByVal PatientId As String, Optional ByVal Self As String = "N") As DataTable
		' A blank PatientId throws here instead of reaching the DAL, so this method always sends a
		' specific patient number. Self defaults to "N" and is passed through.
		If PatientId <> "" Then
			Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
			Return _PatientDAL.GetPatientRelations(PatientId, Self)
		Else
			Throw New Exception("Patient Id cannot be blank.")
		End If
	End Function
	''' <summary>
	'''  Get Source of Information List
	''' </summary>
	''' <param name="sFilterConditions"></param>
	Private Function GetSourceOfInformations(Optional ByVal sFilterConditions As String = "") As DataTable
		' Being Private, this can be called only from inside PatientBLL.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetSourceOfInformations(sFilterConditions)
	End Function

	''' <summary>
	''' PatientMessage is ByRef and is handed straight to the DAL call, so a message can come back
	''' through the caller's variable alongside the Boolean result.
	''' </summary>
	Public Function GetPatientMessage(ByVal PatientNo As String, ByRef PatientMessage As String) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientMessage(PatientNo, PatientMessage)
	End Function
	''' <summary>
	''' Returns the DAL's Boolean and passes the file name and user code through unchanged.
	''' </summary>
	Public Function UpdatePatientPhoto(ByVal PatientNo As String, ByVal FileName As String, ByVal UserCode As String) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.UpdatePatientPhoto(PatientNo, FileName, UserCode)
	End Function

	''' <summary>
	''' Returns the Double produced by the DAL, with no conversion here.
	''' </summary>
	Public Function GetPatientLastWeight(ByVal PatientNo As String) As Double
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientLastWeight(PatientNo)
	End Function
	''' <summary>
	'''  Get Patient List
	'''</summary>
	'''<param name="_Criteria"></param>
	Public Function GetPatient(ByVal _Criteria As Core.Criteria) As IEnumerable(Of PatientDto)
		' Identical to Retrieve: same DAL method, same argument.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatient(_Criteria)
	End Function

	''' <summary>
	''' With no As clause, the result reaches callers typed as Object and must be converted. All
	''' five optional parameters default to empty strings.
	''' </summary>
	Public Function SavePatientRemarks(ByVal PatientNo As String, ByVal PtRemarks As String, Optional ByVal _docode As String = "", Optional ByVal _DpCode As String = "", Optional ByVal Remarksfor As String = "", Optional ByVal NewMode As String = "", Optional ByVal Status As String = "")
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.SavePatientRemarks(PatientNo, PtRemarks, _docode, _DpCode, Remarksfor, NewMode, Status)
	End Function

	''' <summary>
	''' Also declared without a return type, so callers receive Object. The whole IPConsultDto is
	''' passed to the DAL.
	''' </summary>
	Public Function SaveApproximateDischargeDate(ByVal _IPConsultDto As IPConsultDto)
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.SaveApproximateDischargeDate(_IPConsultDto)

	End Function

	''' <summary>
	''' When omitted, VscSlNo and policy are forwarded as empty strings.
	''' </summary>
	Public Function LoadInsuranceDetails(ByVal PatientNo As String, Optional ByVal VscSlNo As String = "", Optional ByVal policy As String = "") As System.Data.DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.LoadInsuranceDetails(PatientNo, VscSlNo, policy)
	End Function
	Public Function LoadApproxDisDate(ByVal PtNo As String, ByVal Vsc_Slno As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.LoadApproxDisDate(PtNo, Vsc_Slno)
	End Function
	''' <summary>
	''' Saves without calling IsValid, so length and first-name rules apply only if the caller ran
	''' IsValid beforehand.
	''' </summary>
	Public Function SavePatientRegistration(ByVal _PatientDto As Core.PatientDto) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.SavePatientRegistration(_PatientDto)
	End Function


	''' <summary>
	''' Like SavePatientRegistration, this does not call IsValid before saving.
	''' </summary>
	Public Function SaveForeigner(ByVal _PatientDto As Core.PatientDto) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.SaveForeigner(_PatientDto)
	End Function
	''' <summary>
	''' sFilterConditions is passed through as raw text, and this layer does not alter it.
	''' </summary>
	Public Function GetPatientList(Optional ByVal sFilterConditions As String = "") As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientList(sFilterConditions)
	End Function

	''' <summary>
	''' Forwards its filter text unchanged, like GetPatientList.
	''' </summary>
	Public Function GetFrontDeskDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetFrontDeskDatatable(sFilterConditions)
	End Function


	''' <summary>
	'''  Get Physician List
	'''</summary>
	'''<param name="sFilterConditions"></param>
    Public Function GetDatatable(Optional ByVal sFilterConditions As String = "", Optional ByVal doctorsCode As String = "") As DataTable
        ' The DAL's third argument is fixed to an empty string, and doctorsCode defaults to empty.
        Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
        Return _PatientDAL.GetDatatable(sFilterConditions, doctorsCode, "")
    End Function

	''' <summary>
	''' Both filter text and type code default to empty strings and are forwarded unchanged.
	''' </summary>
	Public Function GetPatientType(Optional ByVal sFilterConditions As String = "", Optional ByVal sTypeCode As String = "") As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientType(sFilterConditions, sTypeCode)
	End Function

	''' <summary>
	''' Returns the DAL's Boolean for this patient number.
	''' </summary>
	Public Function Check_PatientVisit(ByVal PatientNo As String) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.Check_PatientVisit(PatientNo)
	End Function
	''' <summary>
	''' Forwards its filter text unchanged.
	''' </summary>
	Public Function GetPatientListFD(Optional ByVal sFilterConditions As String = "") As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientListFD(sFilterConditions)
	End Function

	''' <summary>
	''' Status is a Char, so it is written "Y"c; the default is 'Y' when omitted.
	''' </summary>
	Public Function SavePatientDiseasesStatus(ByVal Pt_No As String, ByVal Dis_Type As String, Optional ByVal Status As Char = "Y"c) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.SavePatientDiseasesStatus(Pt_No, Dis_Type, Status)
	End Function
	''' <summary>
	''' Check Patient Diseases Status
	''' </summary>
	''' <param name="Pt_No"></param>
	''' <param name="Dis_Type"></param>
	''' <returns>
	''' <c>true</c> 
	''' </returns>
	''' <remarks>If Diseases Type exist,if exist  retrun true or else false </remarks>
	Public Function CheckDiseasesStatus(ByVal Pt_No As String, ByVal Dis_Type As String) As Boolean
		' Takes the same Pt_No and Dis_Type pair that SavePatientDiseasesStatus writes.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.CheckDiseasesStatus(Pt_No, Dis_Type)
	End Function

	''' <summary>
	''' Get Patient External admit in Visit "V" / Ip "I" 
	''' </summary>
	''' <param name="VisitNo"></param>
	''' <remarks>Get Patient External admit in Visit "V" / Ip "I" </remarks>

	Public Function GetPatientExternalAdmit(VisitNo As String, DocCode As String) As DataTable
		' Uses the same VisitNo and DocCode pair that PatientExternalAdmitSave and
		' PatientExternalAdmitCancel use.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientExternalAdmit(VisitNo, DocCode)
	End Function
	''' <summary>
	''' Patient External admit in Visit "V" / Ip "I" Save With AdmitDate
	''' </summary>
	''' <param name="VisitNo"></param>
	''' <param name="AdmitDate"></param>
	''' <remarks>Patient External admit in Visit "V" / Ip "I" Save With AdmitDate</remarks>
	Public Function PatientExternalAdmitSave(VisitNo As String, DocCode As String, ExtAdm As Char, AdmitDate As Date, RefDocCode As String, PtNo As String, VisitDate As Date) As String
		' ExtAdm is one Char; the summary gives "V" and "I" as its values. The DAL's String result
		' is returned as is.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.PatientExternalAdmitSave(VisitNo, DocCode, ExtAdm, AdmitDate, RefDocCode, PtNo, VisitDate)
	End Function
	''' <summary>
	''' Check Patient is referred to this doctor
	''' </summary>
	''' <param name="DocCode"></param>
	''' <param name="PtNo"></param>
	''' <returns>
	''' Referred String
	''' </returns>
	''' <remarks>Check Patient is referred to this doctor on same day, If not return null </remarks>

	Public Function PatientCheckReferred(DocCode As String, PtNo As String, VisitDate As String) As String
		' VisitDate is a String here, whereas PatientExternalAdmitSave takes a Date, so callers
		' must supply it already formatted.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.PatientCheckReferred(DocCode, PtNo, VisitDate)
	End Function

    ''' <summary>
    ''' Keyed by Vsc_slno rather than by date, unlike PatientCheckReferred.
    ''' </summary>
    Public Function PatientCheckAdmition(DocCode As String, PtNo As String, Vsc_slno As String) As String
        Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
        Return _PatientDAL.PatientCheckAdmition(DocCode, PtNo, Vsc_slno)
    End Function

	''' <summary>
	''' Reads the flag that SetFlagPatientInfoAccess writes and RemoveFlagPatientInfoAccess clears.
	''' </summary>
	Public Function GetFlagPatientInfoAccess(ByVal Ptno As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetFlagPatientInfoAccess(Ptno)
	End Function

	''' <summary>
	''' Returns the DAL's Boolean after recording access for this doctor, user, patient and
	''' Vsc_Slno.
	''' </summary>
	Public Function SetFlagPatientInfoAccess(ByVal DoCode As String, ByVal UserCode As String, ByVal Ptno As String, ByVal VscSlno As String) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.SetFlagPatientInfoAccess(DoCode, UserCode, Ptno, VscSlno)
	End Function

	''' <summary>
	''' Ptno is optional; when omitted, an empty string is passed with the user and HoCode.
	''' </summary>
	Public Function RemoveFlagPatientInfoAccess(ByVal UserCode As String, ByVal HoCode As String, Optional ByVal Ptno As String = "") As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.RemoveFlagPatientInfoAccess(UserCode, HoCode, Ptno)
	End Function
	''' <summary>
	''' Get Patient IP-OP LIst function for list of patientIPOP List for drop down list
	''' </summary>
	''' <param name="_Criteria"></param>
	Public Function GetPatientIPOPList(ByVal _Criteria As String, ByVal DoCode As String, ByVal OPIP As String) As DataTable
		' Here _Criteria is a plain String, unlike the Core.Criteria taken by Retrieve and
		' RetrieveAsDt.
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientIPOPList(_Criteria, DoCode, OPIP)
	End Function
	''' <summary>
	''' Returns a Boolean, whereas the matching save returns a String.
	''' </summary>
	Public Function PatientExternalAdmitCancel(VisitNo As String, DocCode As String) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.PatientExternalAdmitCancel(VisitNo, DocCode)
	End Function


	''' <summary>
	''' Forwards the patient number unchanged.
	''' </summary>
	Public Function GetPatientIPDetails(ByVal Ptno As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientIPDetails(Ptno)
	End Function
	''' <summary>
	''' Returns the DAL's Integer as is.
	''' </summary>
	Public Function CheckDeathStatus(Ptno As String) As Integer
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.CheckDeathStatus(Ptno)
	End Function
	''' <summary>
	''' RowSet is forwarded unchanged with the filter text.
	''' </summary>
	Public Function GetPatientCardListDt(ByVal sFilter As String, ByVal RowSet As Integer) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientCardListDt(sFilter, RowSet)
	End Function
	''' <summary>
	''' Returns the DAL's String result without interpreting it.
	''' </summary>
	Public Function ChangePTDoctorFromCasualty(ByVal PtNo As String, ByVal VisitNo As String, ByVal CasualtyDoCode As String, ByVal UserCode As String) As String
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.ChangePTDoctorFromCasualty(PtNo, VisitNo, CasualtyDoCode, UserCode)
	End Function


	''' <summary>
	''' Takes no date; only the patient and doctor codes are passed.
	''' </summary>
	Public Function CheckIfPatientVisitForDoctorToday(PtNo As String, DoCode As String) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.CheckIfPatientVisitForDoctorToday(PtNo, DoCode)
	End Function
	
	''' <summary>
	''' Forwards both arguments unchanged.
	''' </summary>
	Public Function GetAssesmentPlan(ByVal IpNo As String, EdnType As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetAssesmentPlan(IpNo, EdnType)
	End Function

	''' <summary>
	''' Passes both the casualty doctor code and a default doctor code through to the DAL.
	''' </summary>
	Public Function CheckIfPatientConsolidatedBilled(PtNo As String, CasualtyDoCode As String, dfltDoCode As String) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.CheckIfPatientConsolidatedBilled(PtNo, CasualtyDoCode, dfltDoCode)
	End Function

	''' <summary>
	''' Declared without a return type, so the result reaches callers as Object.
	''' </summary>
	Public Function CheckIfPatientDead(ByVal PtNo As String)
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.CheckIfPatientDead(PtNo)
	End Function

	''' <summary>
	''' Takes the same MRDBlockPatientDto as CheckBlockedAndMergedPatient, and both return a String.
	''' </summary>
	Public Function CheckBlockedPatient(_MRDPatientBlockDto As MRDBlockPatientDto) As String
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.CheckBlockedPatient(_MRDPatientBlockDto)
	End Function
	''' <summary>
	''' Same input type as CheckBlockedPatient, forwarded to a separate DAL method.
	''' </summary>
	Public Function CheckBlockedAndMergedPatient(_MRDPatientBlockDto As MRDBlockPatientDto) As String
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.CheckBlockedAndMergedPatient(_MRDPatientBlockDto)
	End Function

	''' <summary>
	''' Forwards the patient number unchanged.
	''' </summary>
	Public Function GetPatientLstVisitDetl(ByVal PntNo As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientLstVisitDetl(PntNo)
	End Function
	''' <summary>
	''' Takes no arguments and returns the DAL's table.
	''' </summary>
	Public Function LoadBloodPriority() As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.LoadBloodPriority()
	End Function

	''' <summary>
	''' Looks up by patient number; GetVisitNumber below takes the same input.
	''' </summary>
	Public Function GetIPNumber(ByVal PtNo As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetIPNumber(PtNo)
	End Function

	Public Function GetVisitNumber(ByVal PtNo As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetVisitNumber(PtNo)
	End Function


	''' <summary>
	''' Takes an IP number, whereas GetDocodeOP takes a visit number.
	''' </summary>
	Public Function GetDocodeIP(ByVal Ipno As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetDocodeIP(Ipno)
	End Function

	Public Function GetDocodeOP(ByVal Visitno As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetDocodeOP(Visitno)
	End Function

	''' <summary>
	''' Calls the DAL's SetDonor. sDonor defaults to an empty string when omitted.
	''' </summary>
	Public Function SetPatientAsDonor(ByVal IPNo As String, Optional ByVal sDonor As String = "") As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.SetDonor(IPNo, sDonor)
	End Function
	''' <summary>
	''' Passes the IP number and the patient number together.
	''' </summary>
	Public Function GetDiscDetails(ByVal IPNO As String, ByVal PTNO As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetDiscDetails(IPNO, PTNO)
	End Function

	Public Function GetPatientDetl(ByVal PTNO As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientDetl(PTNO)
	End Function

	Public Function GetPatientLastVisit(ByVal PTNO As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientLastVisit(PTNO)
	End Function

	''' <summary>
	''' Calls the DAL's GetDoctorWisePatientRemarks under a shorter name.
	''' </summary>
	Public Function GetDocWisePatientRemarks(ByVal pt_no As String, ByVal docode As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetDoctorWisePatientRemarks(pt_no, docode)
	End Function

	''' <summary>
	''' Same arguments as GetDocWisePatientRemarks but calls a different DAL method.
	''' </summary>
	Public Function GetPatientRemarks(ByVal pt_no As String, ByVal docode As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientRemarks(pt_no, docode)
	End Function

	''' <summary>
	''' Looks up by name, date of birth and mobile number together, with no patient number.
	''' </summary>
	Public Function GetPatientMRDNumber(ByVal name As String, ByVal dob As DateTime, ByVal mobno As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientMrdNumber(name, dob, mobno)
	End Function

	''' <summary>
	''' mhCode defaults to an empty string, the same as in getbarcodepatientdetail.
	''' </summary>
	Public Function getbarcodeforvisit(ByVal ptno As String, Optional ByVal mhCode As String = "") As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.getbarcodeforvisit(ptno, mhCode)
	End Function

	Public Function getbarcodepatientdetail(ByVal ptno As String, Optional ByVal mhCode As String = "") As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.getbarcodepatientdetail(ptno, mhCode)
	End Function

	''' <summary>
	''' VisitDate is a DateTime here and is forwarded unchanged.
	''' </summary>
	Public Function GetPatientScheme(ByVal ptno As String, ByVal VisitDate As DateTime) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientScheme(ptno, VisitDate)
	End Function

	''' <summary>
	''' Calls the DAL's ChangeScheme. PatientPayment defaults to False.
	''' </summary>
	Public Function ChangePatientScheme(ByVal _ChangePatientdto As ChangePatientDTO, Optional ByVal PatientPayment As Boolean = False) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.ChangeScheme(_ChangePatientdto, PatientPayment)
	End Function

	''' <summary>
	''' Calls the DAL's RemoveScheme, with the same DTO and flag as ChangePatientScheme.
	''' </summary>
	Public Function RemovePatientScheme(ByVal _ChangePatientdto As ChangePatientDTO, Optional ByVal PatientPayment As Boolean = False) As Boolean
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.RemoveScheme(_ChangePatientdto, PatientPayment)
	End Function

	''' <summary>
	''' All three codes are required and forwarded unchanged.
	''' </summary>
	Public Function GetPatientPayScheme(ByVal PtNo As String, ByVal SchemeCode As String, HOCode As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetPatientPayScheme(PtNo, SchemeCode, HOCode)
	End Function
	''' <summary>
	''' Forwards the patient number unchanged.
	''' </summary>
	Public Function GetChronologicalMenuforPR(ByVal PtNo As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.GetChronologicalMenuforPR(PtNo)
	End Function
    ''' <summary>
    ''' Looks up by mobile number alone.
    ''' </summary>
    Public Function getPatientInfoByMobileNumber(ByVal mobileNumber As String) As DataTable
        Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
        Return _PatientDAL.getPatientInfoByMobileNumber(mobileNumber)
    End Function
	''' <summary>
	''' Forwards the patient number unchanged, like the other single-key lookups above.
	''' </summary>
	Public Function LoadPHealthcondition(ByVal pt_no As String) As DataTable
		Dim _PatientDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.PatientDAL
		Return _PatientDAL.LoadPHealthcondition(pt_no)
	End Function

End Class
