''' <summary>
''' Holds one patient's registration data as plain settable properties with no logic of its own,
''' sealed and built on DTO. Most strings start empty and PtAlert starts as "N", but PtNo, the name
''' and gender fields, Foreigner, ptmlc and code fields such as vt_code start as Nothing, so readers
''' must handle both. Unset Date properties hold Date.MinValue and numbers hold zero, neither of
''' which can be told apart from a stored value. Each instance gets its own empty docuuploadlist.
''' Nothing here keeps PtDOB, DateOfBirth and the three age fields in step, so whoever fills one
''' must fill the others.
''' </summary>
Public NotInheritable Class PatientDto
    Inherits DTO

    Public Property PtNo As String
    Public Property PtDate As Date
    Public Property HospitalCode As String
    Public Property SalutationCode As String
    Public Property PtFullName As String
    Public Property PtFirstName As String
    Public Property PtMiddleName As String
    Public Property PtLastName As String
    Public Property PtGender As String
    Public Property PtDOB As Date
    Public Property PtAddress1 As String = ""
    Public Property PtAddress2 As String = ""
    Public Property PtAddress3 As String = ""
    Public Property PtAddress4 As String = ""
    Public Property PtPinCode As String = ""
    Public Property PtWorkPhone As String = ""
    Public Property Emirates As String = ""
    Public Property EmiratesId As String = ""
    Public Property DistEmiratesCode As String = ""
    Public Property PtNationality As String = ""
    Public Property PtNationalityCode As String = ""
    Public Property PtPhone As String = ""
    Public Property PtMobile As String = ""
    Public Property PtFax As String = ""
    Public Property PtCity As String = ""
    Public Property PtRegionCode As String = ""
    Public Property PtReligion As String = ""
    Public Property PtReligionCode As String = ""
    Public Property PtLanguage As String = ""
    Public Property PtEmail As String = ""
    Public Property PtServiceNo As String = ""
    Public Property PtCivilCardNo As String = ""
    Public Property PtPhoto As String = ""
    Public Property SourceInfoCode As String = ""
    Public Property Occupation As String = ""
    Public Property OccupationCode As String = ""
    Public Property PrAdd1 As String = ""
    Public Property PrAdd2 As String = ""
    Public Property PrAdd3 As String = ""
    Public Property PrPhone As String = ""
    Public Property Organisation As String = ""
    Public Property PatientType As String = ""
    Public Property CountryCode As String = ""
    Public Property VisitSlno As String = ""
    Public Property BloodGorup As String = ""
    Public Property BloodGorupCode As String = ""
    Public Property CivilCardNo As String = "" 'Accidental_ID
    Public Property MartalStatus As String = "" 'civilstatus
    Public Property NextOfKin As String = ""
    Public Property KinRelation As String = ""
    Public Property LastVisitedDoctor As String = "" 'DOC_CODE
    Public Property PtAlert As String = "N"
    Public Property PtAlertRemarks As String = ""
    Public Property YearAge As Int32
    Public Property MonthAge As Int32
    Public Property DayAge As Int32
    Public Property EditDate As DateTime
    Public Property FNationality As String = ""
    Public Property FNationalityCode As String = ""
    Public Property PassportNo As String = "" 'Doc No
    Public Property DocNo As String = ""
    Public Property IssuePlace As String = ""
    Public Property PassIssueDate As Date
    Public Property PassExpiryDate As Date 'expirydate
    Public Property IssuesDetails As String = "" 'PASSport_D ISSUES_DETAILS
    Public Property DocIssuedDate As Date
    Public Property DocExpiryDate As Date
    Public Property PassRemarks As String = ""
    Public Property PtEmployeeID As String = ""
    Public Property Rpc_PtCode As String = ""
    Public Property Rpc_Type As String = ""
    Public Property mhcode As String = ""
    Public Property ptType As String = ""
    Public Property ptCode As String = ""
    Public Property SchemeCode As String = ""
    Public Property rpc_slno As String = ""
    Public Property Cu_Code As String = ""
    Public Property ptnTotal As Decimal = 0
    Public Property ptnRegFee As Decimal = 0
    Public Property guardRecode As String = ""
    Public Property Ptc_Type As String = ""
    Public Property Ptc_Patient As String = ""
    Public Property Foreigner As String
    Public Property ptmlc As String 'pt_claim
    Public Property PtHomePhone As String = ""
    Public Property PtcInsurance As String = ""
    Public Property PtcInsuranceCompany As String = ""
    Public Property DO_CODE As String = "" '  DOC_CODE
    Public Property IN_CODE As String = "" 'INS_COMP_CODE
    Public Property IsSaved As Boolean
    Public Property Compulsoryvisit As String = ""
    Public Property PTC_PATIENTIMAGENAME As String = ""
    Public Property PTC_PATIENTIMAGEPATH As String = ""
    Public Property PTC_DOCNAME As String = ""
    Public Property PTC_HOSNAME As String = ""
    Public Property Ptc_Ent As String = ""
    Public Property Ptc_MotherName As String = ""
    Public Property Ptc_FatherName As String = ""
    Public Property Ptc_Guardian As String = ""
    Public Property Ptc_Filetype As String = ""
    Public Property ptRelAge As Integer
    Public Property ptRelSex As String
    Public Property ptAnnInCome As Decimal
    Public Property ptc_cncode As String
    Public Property vt_code As String
    Public Property st_code As String
    Public Property Tk_Code As String
    Public Property Ptc_Dtcode As String
    Public Property Ptc_Prtkcode As String
    Public Property Ptc_Prdtcode As String
    Public Property Ptc_Prstcode As String
    Public Property Ptc_Prrgcode As String
    Public Property PtdRenewDate As Date
    Public Property Ptc_PrAdd4 As String = ""
    Public Property Ptc_PrAdd5 As String = ""
    Public Property Ptc_Prpin As String = ""
    Public Property Ptc_Kincontactno As String = ""
    Public Property Ptc_Guard_Recode As String = ""
    Public Property Ptc_Spouse As String = ""
    Public Property Ptc_Retired As String = ""
    Public Property Ptc_Empid As String = ""
    Public Property Srm_Ed_Vc_Relation As String = ""
    Public Property Ptc_Desig As String = ""
    Public Property Ptc_Offphone As String = ""
    Public Property Ptc_Spouseoccode As String = ""
    Public Property Ptc_Spousebgcode As String = ""
    Public Property Ptc_Rhstatus As String = ""
    Public Property Ptc_Spouserhstatus As String = ""
    Public Property Ptn_Marriageage As Integer
    Public Property Ptn_Spousemarriageage As Integer
    Public Property Ptc_Qualification As String = ""
    Public Property Ptc_Spousequalifiation As String = ""
    Public Property Ptc_Custapprovalno As String = ""
    Public Property Ptd_Custapprovaldt As Date
    Public Property Ptc_Offempid As String = ""
    Public Property Ag_Code As String = ""
    Public Property dRenewaldate As Date
    Public Property docuuploadlist As List(Of docuupload) = New List(Of docuupload)
    Public Property PtcMRDSerialno As String = ""
    Public Property DateOfBirth As String = ""
    Public Property sProvider As String = ""
    Public Property RefClinicMRNNo As String = ""
    Public Property ptc_lgcode As String = ""
    Public Property PTC_Vaccination As String = ""

End Class
