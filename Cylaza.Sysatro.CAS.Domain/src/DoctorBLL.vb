' Business layer for doctor data. It checks a DoctorDto's required values and field lengths before
' a create or update, and otherwise forwards each request to DoctorDAL, passing the arguments
' through unchanged with their optional defaults. The class has no fields. Every method except
' IsValid builds its own DoctorDAL for that one call, so nothing carries over from one call to the
' next. Create and Update rely on IsValid throwing to keep a bad DTO away from the data layer.
' Delete and all the query and save methods do no checking here.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DoctorBLL
    ''' <summary>
    ''' Checks run in a fixed order, and the first failure throws a plain Exception with a
    ''' user-facing message, so IsValid never returns False: it returns True or throws. Each length
    ''' is measured after Trim, so leading and trailing spaces don't count; a 98-character name
    ''' padded with five spaces passes the 100 limit. A Nothing string property makes its Trim call
    ''' throw NullReferenceException before any message is built, so every checked field must be
    ''' set, even optional ones such as the address lines.
    ''' </summary>
    Public Function IsValid(ByVal docDto As DoctorDto) As Boolean
        ' The message shows the trimmed length, so a 104-character name reports [104] against the
        ' limit of 100.
        If docDto.DocName.Trim.Length > 100 Then _
            Throw New Exception("Doctor Name length exceeds [" & docDto.DocName.Trim.Length & "] the limit of 100 characters.")

        ' A name made only of spaces trims to length 0 and is rejected here as blank rather than
        ' passing.
        If docDto.DocName.Trim.Length = 0 Then _
            Throw New Exception("Doctor Name cannot be blank.")

        ' The short name is capped at 10 trimmed characters; a 12-character value fails and
        ' reports [12].
        If docDto.DocShortName.Trim.Length > 10 Then _
            Throw New Exception("Short Name length exceeds [" & docDto.DocShortName.Trim.Length & "] the limit of 10 characters.")

        ' Name and short name are the only text fields that must be non-blank; every later string
        ' check has only an upper limit, so empty strings pass.
        If docDto.DocShortName.Trim.Length = 0 Then _
            Throw New Exception("Short Name cannot be blank.")

        ' A speciality code of 0 is treated as not chosen, so 0 cannot serve as a real code; any
        ' other value, negative included, passes this check.
        If docDto.SpCode = 0 Then _
            Throw New Exception("Speciality cannot be blank.")

        If docDto.DocQualification.Trim.Length > 100 Then _
            Throw New Exception("Qualification length exceeds [" & docDto.DocQualification.Trim.Length & "] the limit of 100 characters.")

        ' The four address lines share the same 100-character limit and are checked one by one, so
        ' only the first one that is too long is reported.
        If docDto.DocAddress1.Trim.Length > 100 Then _
            Throw New Exception("Address1 length exceeds [" & docDto.DocAddress1.Trim.Length & "] the limit of 100 characters.")

        If docDto.DocAddress2.Trim.Length > 100 Then _
            Throw New Exception("Address2 length exceeds [" & docDto.DocAddress2.Trim.Length & "] the limit of 100 characters.")

        If docDto.DocAddress3.Trim.Length > 100 Then _
            Throw New Exception("Address3 length exceeds [" & docDto.DocAddress3.Trim.Length & "] the limit of 100 characters.")

        If docDto.DocAddress4.Trim.Length > 100 Then _
            Throw New Exception("Address4 length exceeds [" & docDto.DocAddress4.Trim.Length & "] the limit of 100 characters.")

        ' Phone allows 50 characters but mobile only 20, so a number that fits in the phone field
        ' can still fail in the mobile field.
        If docDto.DocPhone.Trim.Length > 50 Then _
            Throw New Exception("Phone length exceeds [" & docDto.DocPhone.Trim.Length & "] the limit of 50 characters.")

        If docDto.DocMobile.Trim.Length > 20 Then _
            Throw New Exception("Mobile length exceeds [" & docDto.DocMobile.Trim.Length & "] the limit of 20 characters.")

        ' The registration number has the tightest limit of the optional fields, at 15 trimmed
        ' characters.
        If docDto.DocRegNo.Trim.Length > 15 Then _
            Throw New Exception("Registration Number length exceeds [" & docDto.DocRegNo.Trim.Length & "] the limit of 15 characters.")

        ' This is reached only when all eleven checks above have passed.
        Return True
    End Function

    Public Function Create(ByVal docDto As DoctorDto) As DoctorDto
        Dim sqlDal As New DoctorDAL

        ' The Boolean result isn't read. Validation works by throwing, so an invalid DTO stops
        ' here and CreateDoctor is never called. The caller gets whatever DoctorDto the data layer
        ' returns.
        IsValid(docDto)
        Return sqlDal.CreateDoctor(docDto)
    End Function

    Public Function Update(ByVal docDto As DoctorDto) As DoctorDto
        Dim sqlDal As New DoctorDAL

        ' Update applies the same rules as Create, so a stored record that breaks a limit can't be
        ' saved again until it is corrected.
        IsValid(docDto)
        Return sqlDal.UpdateDoctor(docDto)
    End Function

    Public Function Delete(ByVal nId As Long) As Boolean
        Dim sqlDal As New DoctorDAL

        ' Deletion goes by numeric id with no check at this layer; the Boolean comes straight from
        ' DeleteDoctor.
        Return sqlDal.DeleteDoctor(nId)
    End Function

    Public Function Retrieve(ByVal _Criteria As Criteria) As IEnumerable(Of DoctorDto)
        Dim sqlDal As New DoctorDAL

        ' Retrieve and RetrieveDoctor take the same Criteria but call different DAL methods,
        ' GetDoctor and GetMRDDoctor, so the two are not interchangeable.
        Return sqlDal.GetDoctor(_Criteria)
    End Function

    Public Function RetrieveDoctor(ByVal _Criteria As Criteria) As IEnumerable(Of DoctorDto)
        Dim sqlDal As New DoctorDAL

        Return sqlDal.GetMRDDoctor(_Criteria)
    End Function
    Public Function GetDoctorHaveAppCession(ByVal sDoctors As String) As IEnumerable(Of DoctorDto)
        Dim sqlDal As New DoctorDAL

        ' sDoctors is passed on as one string; any list format it needs is set by the data layer.
        Return sqlDal.GetDoctorHaveAppCession(sDoctors)
    End Function

    Public Function RetrieveAsDt() As DataTable
        Dim sqlDal As New DoctorDAL

        ' This parameterless overload calls the DAL's parameterless GetDoctorAsDt. The overload
        ' below needs a Criteria, so a call with no arguments always resolves here.
        Return sqlDal.GetDoctorAsDt()
    End Function

    Public Function RetrieveAsDt(ByVal _Criteria As Criteria, Optional ByVal MhCode As String = "") As DataTable
        Dim sqlDal As New DoctorDAL

        ' MhCode defaults to an empty string, which is forwarded as is rather than dropped.
        Return sqlDal.GetDoctorAsDt(_Criteria, MhCode)
    End Function

    Public Function GetDatatable(Optional ByVal sFilterConditions As String = "", Optional ByVal MhCode As String = "", Optional ByVal VstType As String = "", Optional ByVal Favourite As String = "") As DataTable
        Dim sqlDal As New DoctorDAL

        ' All four filters are optional strings that default to empty and are forwarded in the
        ' same order.
        Return sqlDal.GetDatatable(sFilterConditions, MhCode, VstType, Favourite)
    End Function

    Public Function GetDeptDoctors(ByVal docode As String, Optional ByVal DpCode As String = "", Optional ByVal sNewDeptSettings As String = "N") As DataTable
        Dim sqlDal As New DoctorDAL

        ' sNewDeptSettings defaults to "N"; DpCode defaults to empty.
        Return sqlDal.GetDeptDoctors(docode, DpCode, sNewDeptSettings)
    End Function

    Public Function GetBlockedDoctors(Optional ByVal ExceptLoginDoctor As String = "") As String
        Dim sqlDal As New DoctorDAL

        ' The result is a single String, not a table; an empty ExceptLoginDoctor is passed on
        ' unchanged.
        Return sqlDal.GetBlockedDoctors(ExceptLoginDoctor)
    End Function

    Public Function GetDoctorSpeciality(ByVal DocCode As String) As String
        Dim sqlDal As New DoctorDAL

        Return sqlDal.GetDoctorSpeciality(DocCode)
    End Function

    Public Function GetDoctorDepartment(ByVal DocCode As String, Optional ByVal getDeptCode As Boolean = False) As String
        Dim sqlDal As New DoctorDAL

        ' The String overload takes one doctor code and a getDeptCode flag that defaults to False.
        ' The parameterless overload further down returns a DataTable instead.
        Return sqlDal.GetDoctorDepartment(DocCode, getDeptCode)
    End Function

    Public Function GetDoctorsLeave(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim sqlDal As New DoctorDAL

        ' An empty sFilterConditions is the default and is forwarded unchanged.
        Return sqlDal.GetDoctorsLeave(sFilterConditions)
    End Function

    Public Function GetDoctorDepartment() As DataTable
        Dim sqlDal As New DoctorDAL

        Return sqlDal.GetDoctorDepartment()
    End Function

    Public Function GetDoctorSignatureforInvst(ByVal docode As String) As DataTable
        Dim sqlDal As New DoctorDAL

        ' GetDoctorSignatureforInvst and GetDoctorSignature take the same code but call separate
        ' DAL methods.
        Return sqlDal.GetDoctorSignatureforInvst(docode)
    End Function
    Public Function GetDoctorSignature(ByVal docode As String) As DataTable
        Dim sqlDal As New DoctorDAL
        Return sqlDal.GetDoctorSignature(docode)
    End Function

    Public Function GetUserWiseDoctors(ByVal DoCode As String, Optional ByVal Filter As String = "", Optional ByVal MultiHospitalCode As String = "") As DataTable
        Dim sqlDal As New DoctorDAL

        ' DoCode is required; Filter and MultiHospitalCode default to empty strings.
        Return sqlDal.GetUserWiseDoctors(DoCode, Filter, MultiHospitalCode)
    End Function

    Public Function CheckDoctorLeave(ByVal visitDate As Date, ByVal doCode As String, ByVal sessionCode As String, ByVal ptmhCode As String) As DataTable
        Dim sqlDal As New DoctorDAL

        ' This returns a DataTable, while DoctorLeaveChecking below returns an Integer from a
        ' different DAL method; visitDate is a Date here.
        Return sqlDal.CheckDoctorLeave(visitDate, doCode, sessionCode, ptmhCode)
    End Function
    ' for doctor consulting
    Public Function GetDoctorsForConsulting(ByVal doc_mhcode As String, Optional ByVal searchVal As String = "") As DataTable
        Dim sqlDal As New DoctorDAL

        ' searchVal defaults to empty; doc_mhcode is required.
        Return sqlDal.GetDoctorsForConsulting(doc_mhcode, searchVal)
    End Function
    Public Function GetSession(Optional ByVal searchVal As String = "") As DataTable
        Dim sqlDal As New DoctorDAL

        Return sqlDal.GetSession(searchVal)
    End Function
    Public Function GetDoctorsConsultingRoom(ByVal do_date As String, ByVal doc_mhcode As String, ByVal opdccode As String, ByVal searchval As String) As DataTable
        Dim sqlDal As New DoctorDAL

        ' do_date is taken as a String here, unlike the Date parameters elsewhere in this class,
        ' so any date formatting is the caller's job.
        Return sqlDal.GetDoctorsConsultingRoom(do_date, doc_mhcode, opdccode, searchval)
    End Function
    'for doctor fee
    Public Function GetDoctorFee(ByVal ptnO As String, ByVal doCode As String, ByVal slNo As String, ByVal visitDate As Date, ByVal schemeCode As String, ByVal ptCode As String, ByVal ptmhCode As String, ByVal ptvisittype As String, Optional ByVal cross As String = "N") As DataTable
        Dim sqlDal As New DoctorDAL

        ' The eight required values are forwarded in declared order; cross defaults to "N".
        Return sqlDal.GetDoctorFee(ptnO, doCode, slNo, visitDate, schemeCode, ptCode, ptmhCode, ptvisittype, cross)
    End Function

    Public Function GetAllDepartment(Optional ByVal _filter As String = "") As DataTable
        ' From here on the DAL is created inline for the one call, which works the same as the
        ' local variable used above.
        Return New DoctorDAL().GetAllDepartment(_filter)
    End Function

    Public Function GetAllDepartmentListRefReq(Optional ByVal _filter As String = "", Optional ByVal MhCode As String = "") As DataTable
        Return New DoctorDAL().GetAllDepartmentListRefReq(_filter, MhCode)
    End Function

    Public Function GetDeptWiseAvailDoctors(Optional ByVal Filter As String = "") As DataTable
        Return New DoctorDAL().GetDeptWiseAvailableDoctors(Filter)
    End Function
    Public Function GetDeptWiseAvailDoctorsRefReq(Optional ByVal Filter As String = "", Optional ByVal MhCode As String = "", Optional ByVal sDate As Date = Nothing) As DataTable
        ' An omitted sDate becomes the Date type's default value (Date.MinValue), not an absent
        ' value, and that is what the data layer receives.
        Return New DoctorDAL().GetDeptWiseAvailDoctorsRefReq(Filter, MhCode, sDate)
    End Function

    Public Function DoctorSessionCount(ByVal DoCode As String) As Integer
        ' This returns an Integer straight from the DAL.
        Return New DoctorDAL().DoctorSessionCount(DoCode)
    End Function
    Public Function DoctorLeaveChecking(ByVal DoCode As String, ByVal RefeReqDate As Date) As Integer
        Return New DoctorDAL().DoctorLeaveChecking(DoCode, RefeReqDate)
    End Function


    Public Function GetMultiHospitalDoctors(ByVal Criteria As Criteria, ByVal MhCode As String) As DataTable
        ' The BLL and DAL names differ (GetMultiHospitalDoctors and GetMultiDoctors); the
        ' arguments are forwarded in the same order.
        Return New DoctorDAL().GetMultiDoctors(Criteria, MhCode)
    End Function

    Public Function EMR_GetDepartment(Optional ByVal sfilter As String = "", Optional ByVal Favourite As String = "") As DataTable
        Return New DoctorDAL().EMR_GetDepartment(sfilter, Favourite)
    End Function
    Public Function CheckCasualtyDoctor(ByVal DoCode As String) As Boolean
        ' The Boolean comes directly from the DAL.
        Return New DoctorDAL().CheckCasualtyDoctor(DoCode)
    End Function

    Public Function GetUserDefaultDoctor(ByVal UserCode As String) As DataTable
        Return New DoctorDAL().GetUserDefaultDoctor(UserCode)
    End Function
    Public Function GetDoctorCodeFromUniqueId(ByVal DocUniqueId As String) As String
        ' Both lookups map a unique-id string to a code string through separate DAL methods.
        Return New DoctorDAL().GetDoctorCodeFromUniqueId(DocUniqueId)
    End Function
    Public Function GetDoctorSessionFromUniqueId(ByVal SessionUniqueId As String) As String
        Return New DoctorDAL().GetDoctorSessionFromUniqueId(SessionUniqueId)
    End Function
    Public Function EMR_GetSpeciality(ByVal DpCode As String, Optional ByVal sfilter As String = "") As DataTable
        Return New DoctorDAL().EMR_GetSpeciality(DpCode, sfilter)
    End Function
    Public Function EMR_GetDepartmentHead(ByVal SpCode As String, Optional ByVal sfilter As String = "") As DataTable
        Return New DoctorDAL().EMR_GetDepartmentHead(SpCode, sfilter)
    End Function

    Public Function SaveDoctorUnderSpeciality(ByVal _docHeadDetail As DoctorDto, ByVal _deptSubDoctrdto As List(Of DoctorDto)) As Boolean
        Dim _DoctorDAL As New DoctorDAL()
        ' The head DoctorDto and the list are passed as given, and none of them goes through
        ' IsValid.
        Return _DoctorDAL.SaveDoctorUnderSpeciality(_docHeadDetail, _deptSubDoctrdto)
    End Function
    Public Function DeleteDoctorUnderSpeciality(ByVal _docHeadDetail As DoctorDto, ByVal _deptSubDoctrdto As List(Of DoctorDto)) As Boolean
        Dim _DoctorDAL As New DoctorDAL()
        Return _DoctorDAL.DeleteDoctorUnderSpeciality(_docHeadDetail, _deptSubDoctrdto)
    End Function
    Public Function GetHouseSurgeons(Optional ByVal Filter As String = "") As DataTable
        ' The BLL name differs from the DAL method it calls, GetHouseSurgeonsList.
        Return New DoctorDAL().GetHouseSurgeonsList(Filter)
    End Function

    Public Function GetAllDoctorsfromSpeciality(ByVal Docode As String, Optional ByVal sFilter As String = "") As DataTable
        Return New DoctorDAL().GetAllDoctorsFromSpeciality(Docode, sFilter)
    End Function
    Public Function LoadDailyVisitAdmitDoc(ByVal Docode As String, ByVal VisitType As String) As DataTable
        Return New DoctorDAL().LoadDailyVisitAdmitDoc(Docode, VisitType)
    End Function
    Public Function GetDoctorInfo(ByVal DoCode As String) As DataTable
        Return New DoctorDAL().GetDoctorInfo(DoCode)
    End Function
    Public Function GetAppConsult(ByVal DoCode As String) As DataTable
        Return New DoctorDAL().GetAppConsult(DoCode)
    End Function
    Public Function GetSurgeryCount(ByVal DoCode As String) As DataTable
        Return New DoctorDAL().GetSurgeryCount(DoCode)
    End Function
    Public Function getAdmittedPatient(ByVal DoCode As String) As DataTable
        Return New DoctorDAL().getAdmittedPatient(DoCode)
    End Function
    Public Function GetPanicValueDetails(ByVal DoCode As String) As DataTable
        Return New DoctorDAL().GetPanicValueDetails(DoCode)
    End Function
    Public Function GetVIPPatientDetails(ByVal DoCode As String) As DataTable
        Return New DoctorDAL().GetVIPPatientDetails(DoCode)
    End Function
    Public Function GetDoctorInfoList(Optional ByVal DoCode As String = "", Optional ByVal DocName As String = "") As DataTable
        Return New DoctorDAL().GetDoctorInfoList(DoCode, DocName)
    End Function
    Public Function GetTaxSettingsForDoctor(ByVal _DoCode As String, ByVal _MhCode As String) As DataTable
        Return New DoctorDAL().GetTaxSettingsForDoctor(_DoCode, _MhCode)
    End Function
    Public Function GetSpecialFeeForDoctors(ByVal docode As String, ByVal hocode As String, ByVal schemecode As String) As Double
        ' This returns a Double rather than a table; all three codes are required.
        Return New DoctorDAL().GetSpecialFeeForDoctors(docode, hocode, schemecode)
    End Function
    Public Function GetLaserTreatment(Optional ByVal filter As String = "") As DataTable
        Return New DoctorDAL().GetLaserTreatment(filter)
    End Function
    Public Function GetSideEffects(Optional ByVal filter As String = "") As DataTable
        Return New DoctorDAL().GetSideEffects(filter)
    End Function
    Public Function GetPrevMedication(Optional ByVal docode As String = "") As DataTable
        Return New DoctorDAL().GetPrevMedication(docode)
    End Function
    Public Function GetMedicineTaken(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal visitno As String = "", Optional ByVal hocode As String = "", Optional ByVal opnkey As String = "") As DataTable
        ' All five keys are optional and default to empty strings, and they are forwarded in the
        ' same order.
        Return New DoctorDAL().GetMedicineTaken(docode, ptno, visitno, hocode, opnkey)
    End Function
    Public Function SaveLaserHairRemoval(ByVal _laserdto As LaserHairRemovalDto) As Boolean
        ' The DTO is saved with no validation at this layer.
        Return New DoctorDAL().SaveLaserHairRemoval(_laserdto)
    End Function

    Public Function GetLaserTreatmentDetails(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal visitno As String = "", Optional ByVal hocode As String = "", Optional ByVal opnkey As String = "") As DataTable
        Return New DoctorDAL().GetLaserTreatmentDetails(docode, ptno, visitno, hocode, opnkey)
    End Function
    Public Function GetPrevLaserTreatmentDetails(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal hocode As String = "") As DataTable
        Return New DoctorDAL().GetPrevLaserTreatmentDetails(docode, ptno, hocode)
    End Function
    Public Function GetTreatmentDetails(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal visitno As String = "", Optional ByVal hocode As String = "", Optional ByVal opnkey As String = "") As DataTable
        Return New DoctorDAL().GetTreatmentDetails(docode, ptno, visitno, hocode, opnkey)
    End Function
    Public Function getprevLaserDetails(ByVal fdate As Date, ByVal tdate As Date, Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal hocode As String = "") As DataTable
        ' fdate and tdate are required here, unlike the optional keys that follow them.
        Return New DoctorDAL().getprevLaserDetails(fdate, tdate, docode, ptno, hocode)
    End Function
    Public Function GetPrevMedicineTaken(ByVal fdate As Date, ByVal tdate As Date, Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal hocode As String = "") As DataTable
        Return New DoctorDAL().GetPrevMedicineTaken(fdate, tdate, docode, ptno, hocode)
    End Function
    Public Function GetPrevTreatmentDetails(ByVal fdate As Date, ByVal tdate As Date, Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal hocode As String = "") As DataTable
        Return New DoctorDAL().GetPrevTreatmentDetails(fdate, tdate, docode, ptno, hocode)
    End Function
    Public Function GetOpnKey(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal visitno As String = "", Optional ByVal hocode As String = "") As DataTable
        Return New DoctorDAL().GetOpnKey(docode, ptno, visitno, hocode)
    End Function
    Public Function SetConfidentialDataHidingDocList(ByVal _doCodeList As List(Of String), ByVal depCode As String, ByVal _doCodeListCancel As List(Of DoctorDto)) As Boolean

        ' Codes to set arrive as plain strings, while cancellations arrive as DoctorDto objects;
        ' both lists go through unchanged with depCode.
        Return New DoctorDAL().SetConfidentialDataHidingDocList(_doCodeList, depCode, _doCodeListCancel)
    End Function
    Public Function GetDeptWiseConsultationDataRestrictedDoctors(ByVal depCode As String, Optional ByVal Filter As String = "") As DataTable
        ' depCode is required; Filter defaults to empty.
        Return New DoctorDAL().GetDeptWiseConsultationDataRestrictedDoctors(depCode, Filter)
    End Function
End Class
