''' <summary>
''' Carries a blood request header with patient, bed, requesting doctor and timing details. Its
''' component lines sit in RequestedComponents as BloodBankBloodRequestDETAILSDto items, which
''' repeat BloodRequestCode so header and lines can be paired. RequestedComponents starts as
''' Nothing, so a caller must assign a list before adding lines. Several yes/no-style values are
''' single Char properties, most with a companion remark string. An unset Char reads as ChrW(0), and
''' an unset RequestedDT or RequiredDT reads as DateTime.MinValue. The string fields after Diagnosis
''' hold further form values as plain text, separate from the typed component list.
''' </summary>
Public NotInheritable Class BloodBankBloodRequestDto
    Public Property BloodRequestCode() As String
    Public Property Patient() As String
    Public Property BloodGroup() As String
    Public Property IPNO() As String
    Public Property BedNo() As String
    Public Property Indication() As String
    Public Property RequestedDoctor() As String
    Public Property PreTransfuse() As Char
    Public Property RemarkPreTransfuse() As String
    Public Property ReasonPreTransfuse() As Char
    Public Property RemarkReason() As String
    Public Property PregHO() As Char
    Public Property RemarksPregHO() As String
    Public Property RequestedDT() As DateTime
    Public Property RequiredDT() As DateTime
    Public Property Emergency() As Char
    Public Property RequestType() As Char
    Public Property GroupTestLab() As Char
    Public Property SampleCollected() As Char
    Public Property User() As String
    Public Property commonremark() As String
    Public property RequestedComponents as list(of BloodBankBloodRequestDETAILSDto)
        

    'Extra fields
    Public Property Diagnosis() As String
Public Property Bloodborn() As String
Public Property BloodbornRemarks() As String
Public Property HB() As String
Public Property Required() As String
Public Property HDNB() As String
Public Property StillBirth() As String
Public Property Wholeblood() As String
Public Property Packedred() As String
Public Property Freshfrozen() As String
Public Property Platelet() As String
Public Property Cryoprecipitate() As String
Public Property RequiredOther() As String
End Class
