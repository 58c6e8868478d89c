''' <summary>
''' Carries the fields of one registration visit as plain settable properties, with no logic of its
''' own, so filling and reading it is left entirely to other code. The properties follow the table
''' prefixes listed in the comment below, and nothing here checks that related values agree. The
''' class cannot be subclassed and inherits whatever DTO supplies.
''' </summary>
Public NotInheritable Class CANewRegVisitDto : Inherits DTO

    ''' <summary>
    ''' Strings with an initializer start as an empty string, so reading one before assignment gives
    ''' "" and never Nothing.
    ''' </summary>
    Public Property VisitNo As String = ""
    Public Property VisitSlNo As String = ""
    Public Property VisitSlNoUnique As String = ""
    ''' <summary>
    ''' An unassigned Date holds Date's default value rather than Nothing, so "not set" cannot be
    ''' told apart from that value without an agreed convention.
    ''' </summary>
    Public Property VisitDate As Date
    Public Property VisitedTime As Date
    Public Property PatientNo As String = ""
    Public Property DoctorCode As String = ""
    Public Property SchemeCode As String = ""
    Public Property InsuranceNo As String = ""
    Public Property Cancelled As Boolean
    Public Property IsReferenceRequest As Boolean
    Public Property RefRequestDoctor As String = ""
    Public Property RefRequestRemarks As String = ""
    Public Property RefApprovalRequired As Boolean
    Public Property EmergencyVisit As Boolean
    Public Property MLC As Boolean
    Public Property HospitalCode As String = ""
    Public Property NewInsurance As Boolean
    ''' <summary>
    ''' Defaults to zero when not assigned.
    ''' </summary>
    Public Property App_BkSlno As Long
    ''Tables: VISIT_BASIC(RPC), VISIT_STATIC(VSC), PATIENT STATIC(PTC), PATIENT_VARIABLE(PTN), 
    ''        DOCTOR_BASIC(DOC), VISIT_CONSULTING(CCC), SPECIALITY_BASIC(SPC), VISIT_TOKEN(VST), 
    ''        INSURANCE_DETAIL(INS), VISIT_CHANGED(VSD) 
    ''        PATIENT_WORK_PLACE(PWP), PATIENT_MLCDET(MLC)

    'VISIT_BASIC---
    Public Property rpc_sLno As String
    ''' <summary>
    ''' This property and the three after it have no initializer and start as Nothing, unlike most
    ''' strings here, so callers must check before using them.
    ''' </summary>
    Public Property vsc_FinYear As String
    Public Property vsc_Type As String
    Public Property vsc_ContactPerson As String
    Public Property vsc_ContactNo As String
    Public Property cs_Code As String = ""
    ''PATIENT_STATIC
    Public Property vsn_Token As Integer
    Public Property pt_No As String = ""
    Public Property vsc_Mark As String = ""
    ''' <summary>
    ''' Fees are held as a String that starts as Nothing, so any arithmetic needs the caller to
    ''' parse it first.
    ''' </summary>
    Public Property vsc_Fees As String
    Public Property vsc_Cancel As String = ""
    Public Property vsc_Ent As String = ""
    Public Property Rpc_Cnt As String = ""
    Public Property vsc_Patient As String = ""
    Public Property vsc_ActSlNo As String
    Public Property vsc_ActDate As Date
    ''VISIT_CONSULTING----
    Public Property doc_ConType As String = ""
    Public Property cn_Code As String = ""
    Public Property us_Code As String = ""
    ''' <summary>
    ''' A Decimal, so it starts at zero when unset.
    ''' </summary>
    Public Property ccc_SlNo As Decimal
    ''VISIT_STATIC
    Public Property vsc_Ind As String
    Public Property vsn_Order As Integer
    Public Property vsc_AdvbkFee As String
    Public Property vsc_Entry As String = ""
    Public Property vsc_First As String
    ''VISIT_TOKEN---
    Public Property priority As String = ""
    Public Property rpc_Cacr As String = ""
    Public Property vsd_AppTime As Date
    Public Property ptc_StandBy As String = ""
    Public Property vsd_ToappTime As Date
    Public Property vsc_InsClaim As String = ""
    ''for doctor attended fetching|SSRS REPORT
    Public Property vsc_RefDoctor As String = ""
    ''' <summary>
    ''' Starts as Nothing, while its neighbours start as "".
    ''' </summary>
    Public Property vsc_refHosName As String
    Public Property mh_Code As String = ""
    ''for doctor attended fetching
    Public Property vsn_SerialNo As Integer
    Public Property vsc_lastFeeDate As Date
    Public Property vsc_Status As String = ""
    Public Property vsd_visitFollowUpdt As Date
    Public Property vsc_OpdCode As String = ""
    Public Property vsc_RoomCode As String = ""

    Public Property vsc_drComments As String = ""
    Public Property vsc_confeeRenewd As String = ""

    Public Property vsc_Machine As String = ""
    Public Property vsc_OsUser As String = ""
    Public Property vsc_Module As String = ""
    Public Property vsc_InHouse As String = ""
    'added on 12.02.2012 to resolve fractional MRDSerialno issue
    Public Property PTC_MRDSERNO As String = ""
    Public Property PTC_OLDMRDSERNO As String = ""

    ''For New Doctor
    Public Property isseparatebill As String = ""

    Public Property VSC_WHOBROUGHT As String = ""

    ''' <summary>
    ''' The explicit False is the same value Boolean would have by default.
    ''' </summary>
    Public Property CrosVst As Boolean = False

    Public Property Cvrefdocode As String = ""

    Public Property CvRefVscSlno As String = ""
    Public Property Old_Docode As String = ""

    Public Property TriageCat As String = ""

End Class
