''' <summary>
''' Holds one cytology entry as flat values: a serial and entry date, a long set of single-character
''' flags, free-text findings, and keys plus status text, all on a DTO base. Four properties also
''' implement members of ICommondata and ILabVerificationCheckDTO, so code written against those
''' interfaces reads and writes the same values as code using the class. It has no methods.
''' </summary>
Public Class CytologyDto
    Inherits DTO
    Implements ICommondata
    Implements ILabVerificationCheckDTO
    Public Property CytologySerial As String = ""
    ''' <summary>
    ''' This date is not Nullable, so an unset entry date reads as DateTime.MinValue and cannot be
    ''' told apart from that value.
    ''' </summary>
    Public Property EntryDate As DateTime

    ''' <summary>
    ''' Each flag is a Char that starts as "N"c; the class accepts any character and does not link
    ''' related flags.
    ''' </summary>
    Public Property Adenocarcinoma As Char = "N"c
    Public Property AdenocarcinomaEndocervical As Char = "N"c
    Public Property AdenocarcinomaEndometrial As Char = "N"c
    Public Property AdenocarcinomaOther As Char = "N"c
    Public Property AIS As Char = "N"c
    Public Property ASC As Char = "N"c
    Public Property ASCH As Char = "N"c
    Public Property ASCUS As Char = "N"c
    Public Property NonNeoplasticAtrophy As Char = "N"c
    Public Property SquamousCarcinoma As Char = "N"c
    Public Property DiagnosisNegative As Char = "N"c
    Public Property DiagnosisEpithelial As Char = "N"c
    Public Property DiagnosisOther As Char = "N"c
    Public Property EpithelialCellAbnormally As Char = "N"c
    Public Property HSIL As Char = "N"c
    Public Property HSILencompass As Char = "N"c
    Public Property HSILinvasion As Char = "N"c
    Public Property NonNeoplasticHysterectomy As Char = "N"c
    Public Property NonNeoplasticInflamation As Char = "N"c
    Public Property NegativeIntraepithelial As Char = "N"c
    Public Property NonNeoplasticLucd As Char = "N"c
    Public Property LSIL As Char = "N"c
    Public Property LSICINI As Char = "N"c
    Public Property OtherNeoplasm As Char = "N"c
    Public Property FavOrNeoplastic As Char = "N"c
    Public Property FavOrNeoplasticEndocervial As Char = "N"c
    Public Property FavOrNeoplasticGlandular As Char = "N"c
    Public Property NOS As Char = "N"c
    Public Property NOSEndocervial As Char = "N"c
    Public Property NOSEndometrial As Char = "N"c
    Public Property NOSGlandular As Char = "N"c
    Public Property OrgActinomyces As Char = "N"c
    Public Property OrgCandida As Char = "N"c
    Public Property OrgShiftFlora As Char = "N"c
    Public Property OrgHerpesSimplex As Char = "N"c
    Public Property OrgTrichomonas As Char = "N"c
    Public Property NonNeoplasticRadiation As Char = "N"c
    Public Property NonNeoplasticReactive As Char = "N"c
    Public Property Satisfactory As Char = "N"c
    Public Property Unsatisfactory As Char = "N"c
    Public Property ConventionalSmear As Char = "N"c
    Public Property LiquidBasedSmear As Char = "N"c
    ''' <summary>
    ''' The free-text fields start as empty strings.
    ''' </summary>
    Public Property ClinicalDiagnosis As String = ""
    Public Property SpecimenReceived As String = ""
    Public Property InterpretationORrecommendation As String = ""
    ''' <summary>
    ''' From here down the strings have no initializer, so they are Nothing until assigned, unlike
    ''' the properties above; guard before calling string methods on them.
    ''' </summary>
    Public Property BillNo As String
    Public Property BmcCnt As String
    Public Property EntryDone As String

    ''' <summary>
    ''' The Implements clause makes this property the interface member itself, so both views share
    ''' one value.
    ''' </summary>
    Public Property HideResult As String Implements ICommondata.HideResult
    Public Property OuCode As String
    Public Property PdCode As String
    Public Property PdSubCode As String
    Public Property ProvisionalResult As String Implements ICommondata.ProvisionalResult
    ''' <summary>
    ''' This and ReturnStatus satisfy ILabVerificationCheckDTO, so code using that interface can
    ''' read or set them without the concrete type.
    ''' </summary>
    Public Property ReturnRemark As String Implements ILabVerificationCheckDTO.ReturnRemark
    Public Property ReturnStatus As String Implements ILabVerificationCheckDTO.ReturnStatus
End Class
