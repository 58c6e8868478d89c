''' <summary>
''' Describes one bag's status change under a request, with Issue, ReturnStock, Unuseful and
''' PartialIssue held as strings. HospitalCode, IPNO, userName, outlet and Nurse start as empty
''' strings, while the other text fields start as Nothing.
''' </summary>
Public NotInheritable Class BloodBankCrossMatchedBagsStatusDetailsDto
    Public Property RequestCode() As String
    Public Property BagNo() As String
    Public Property Issue() As String
    Public Property ReturnStock() As String
    Public Property Unuseful() As String
    Public Property Remarks() As String
    Public Property TimeOfAction() As DateTime
    Public Property BillNo() As String
    Public Property PartialIssue() As String
    Public Property Volume() As Integer
    Public Property HospitalCode() As String = ""
    Public Property IPNO As String = ""
    Public Property userName As String = ""
    Public Property outlet As String = ""
    Public Property Nurse As String = ""
End Class
