''' <summary>
''' Holds the data for one lead: patient identity, contact and address details, follow-up date and
''' lead text. Address, contact, nationality, religion, relation, language and email strings default
''' to empty. Name fields, lead text fields and dates have no initializer, so the strings among them
''' start as Nothing.
''' </summary>
Public NotInheritable Class LeadManagementDto
    Inherits DTO

    Public Property PtNo() As String
    Public Property refPtno() As String
    Public Property LDate() As Date
    Public Property HospitalCode() As String
    Public Property LDC_FOR() As String
    Public Property SalutationCode() As String
    ''' <summary>
    ''' PtFullName is a separate property, and nothing here builds it from the first, middle and
    ''' last names, so the two can disagree if only one is set.
    ''' </summary>
    Public Property PtFullName() As String
    Public Property PtFirstName() As String
    Public Property PtMiddleName() As String
    Public Property PtLastName() As String
    Public Property SourceofInf() As String
    Public Property PtGender() As String
    Public Property PtDOB() As Date
    Public Property FollowUpDt() As Date
    Public Property Leadtype() As String
    Public Property LeadTitle() As String
    Public Property LeadDesc() As String
    Public Property PrefComm() As String
    Public Property FinYear() As String
    Public Property PtAddress1() As String = ""
    Public Property PtAddress2() As String = ""
    Public Property PtAddress3() As String = ""
    Public Property PtAddress4() As String = ""
    Public Property PtPinCode() As String = ""
    Public Property PtState() As String = ""
    Public Property LDCSLNO() As String
    Public Property PtNationality() As String = ""
    Public Property PtNationalityCode() As String = ""
    Public Property PtPhone() As String = ""
    Public Property PtMobile() As String = ""
    Public Property PtFax() As String = ""
    Public Property PtCity() As String = ""
    Public Property PtRegionCode() As String = ""
    Public Property PtReligion() As String = ""
    Public Property PtReligionCode() As String = ""
    Public Property PtRelation() As String = ""
    Public Property PtRelationCode() As String = ""
    Public Property PtLanguage() As String = ""
    Public Property PtEmail() As String = ""
    ''' <summary>
    ''' The three age parts are independent Integers that start at zero, and nothing here derives
    ''' them from PtDOB.
    ''' </summary>
    Public Property YearAge() As Integer
    Public Property MonthAge() As Integer
    Public Property DayAge() As Integer
    Public Property EditDate() As Date
    ''' <summary>
    ''' Defaults to empty, so it is not Nothing unless a caller sets it to Nothing.
    ''' </summary>
    Public Property mhcode As String = ""
End Class
