''' <summary>
''' Holds one culture-and-sensitivity record as plain properties, with no behaviour of its own. It
''' inherits DTO and exposes HideResult and ProvisionalResult through ICommondata, so code typed
''' against that interface can read those two fields. Most strings start as empty strings and both
''' lists start empty, so none of them is Nothing unless a caller assigns Nothing. BillNo, BmcCnt,
''' EntryDone, HideResult, OuCode, PdCode, PdSubCode and ProvisionalResult have no initializer and
''' start as Nothing.
''' </summary>
Public Class CultureSensitivityResult
    Inherits DTO
    Implements ICommondata
    Public Property MRCSlno As String = ""

    Public Property BillNo As String
    Public Property BmcCnt As String
    Public Property EntryDone As String
    Public Property HideResult As String Implements ICommondata.HideResult
    Public Property OuCode As String
    Public Property PdCode As String
    Public Property PdSubCode As String
    Public Property ProvisionalResult As String Implements ICommondata.ProvisionalResult
    ''' <summary>
    ''' With no access modifier, Visual Basic makes a class property Public, so this is as visible
    ''' as its neighbours.
    ''' </summary>
    Property AntibioticResultList As List(Of AntibioticResult) = New List(Of AntibioticResult)
    Public Property AntibioticsList As List(Of Antibiotics) = New List(Of Antibiotics)
    Public Property SpecimenCode As String = ""
    Public Property InvestigationCode As String = ""
    Public Property Smear As String = ""
    ''' <summary>
    ''' DateTime properties with no initializer hold DateTime.MinValue until set.
    ''' </summary>
    Public Property ReceiptDate As DateTime
    Public Property OrgCode1 As String = ""
    Public Property OrgCode2 As String = ""
    Public Property OrgCode3 As String = ""
    Public Property OrgCode4 As String = ""
    Public Property Growth1 As String = ""
    Public Property Growth2 As String = ""
    Public Property Growth3 As String = ""
    Public Property Growth4 As String = ""
    Public Property MrdDate As DateTime
    Public Property LabNo As String = ""
    Public Property ClinicalDetails As String = ""
    Public Property DiagnosisDetails As String = ""
    Public Property MrcSite As String = ""
    Public Property CllectedDate As DateTime
    Public Property CenterLine As Char = "N"c
    Public Property NosoComial As Char = "N"c
    Public Property Openion As String = ""
    Public Property MRC_Cancel As Char = "N"c
    Public Property MRC_Printed As Char = "N"c
    Public Property MR_NO As String = ""
    Public Property ReturnStatus As String = ""
    Public Property Returnremark As String = ""

End Class
