''' <summary>
''' Declares data holders for microscopy and antibiotic results, none with behaviour of its own.
''' MicroscopyResult inherits DTO and implements both ICommondata and ILabVerificationCheckDTO, so
''' it can be passed wherever either interface is expected. Its antibiotics are kept in
''' ListOfAntibiotics as Antibiotics items. MicrobiologyResultDetail and LabVerificationCheckDTO
''' share no base type or interface here.
''' </summary>
Public Class MicroscopyResult
    Inherits DTO
    Implements ICommondata
    Implements ILabVerificationCheckDTO

    Public Property Slno As String
    Public Property LabNo As String
    Public Property ReceivedDate As DateTime
    Public Property SpecimenCode As String
    Public Property Site As String
    Public Property ClinicalData As String
    Public Property ProvisionalDiagnosis As String
    Public Property ClinicalReceivedDate As DateTime
    Public Property ProvisionalReceivedDate As DateTime
    Public Property PreliminaryReport As String
    Public Property FinalReport As String
    Public Property Opinion As String
    ''' <summary>
    ''' Created with New, so each instance starts with its own empty list rather than Nothing.
    ''' </summary>
    Public Property ListOfAntibiotics As New List(Of Antibiotics)
    Public Property Mode As String
    Public Property MrNo As String
    Public Property BillNo As String
    Public Property BmcCnt As String
    Public Property EntryDone As String
    Public Property HideResult As String Implements ICommondata.HideResult
    Public Property OuCode As String
    Public Property PdCode As String
    Public Property PdSubCode As String
    Public Property ProvisionalResult As String Implements ICommondata.ProvisionalResult

    Public Property ReturnRemark As String Implements ILabVerificationCheckDTO.ReturnRemark
    Public Property ReturnStatus As String Implements ILabVerificationCheckDTO.ReturnStatus
End Class

Public Class Antibiotics
    Public Property AntibioticCode As String
    Public Property Doze As String = ""
    Public Property Duration As String = ""
    Public Property Saved As Boolean
    Public Property Removed As Boolean
    ''' <summary>
    ''' AntiTaken is a Char that starts as "N"c, while MicrobiologyResultDetail.Antitaken is a
    ''' String that starts as Nothing.
    ''' </summary>
    Public Property AntiTaken As Char = "N"c

End Class

Public Class MicrobiologyResultDetail

    ''' <summary>
    ''' Setting a String to Nothing is the same as giving it no initializer, so these stay Nothing,
    ''' not empty, until set. Result has five slots, while MIC, Zone and hideinprint have four each.
    ''' </summary>
    Public Property MIC1 As String = Nothing
    Public Property MIC2 As String = Nothing
    Public Property MIC3 As String = Nothing
    Public Property MIC4 As String = Nothing
    Public Property Result1 As String = Nothing
    Public Property Result2 As String = Nothing
    Public Property Result3 As String = Nothing
    Public Property Result4 As String = Nothing
    Public Property Result5 As String = Nothing
    Public Property Zone1 As String = Nothing
    Public Property Zone2 As String = Nothing
    Public Property Zone3 As String = Nothing
    Public Property Zone4 As String = Nothing
    Public Property SerialNo As String = Nothing
    Public Property Antibiotic As String = Nothing
    Public Property Antitaken As String = Nothing
    ''' <summary>
    ''' Nothing assigned to a Date gives Date.MinValue, not null, so a test for an unset edit date
    ''' must compare against that value.
    ''' </summary>
    Public Property EditDate As Date = Nothing
    Public Property AntibioticName As String = Nothing
    Public Property hideinprint As String = Nothing
    Public Property hideinprint2 As String = Nothing
    Public Property hideinprint3 As String = Nothing
    Public Property hideinprint4 As String = Nothing
End Class

Public Class LabVerificationCheckDTO
    ''' <summary>
    ''' These start as empty strings, while MicroscopyResult's ReturnStatus and ReturnRemark start
    ''' as Nothing. This class does not implement ILabVerificationCheckDTO.
    ''' </summary>
    Public Property ReturnStatus As String = ""

    Public Property ReturnRemark As String = ""
End Class
