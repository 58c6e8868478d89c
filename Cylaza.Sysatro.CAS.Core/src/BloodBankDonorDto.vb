''' <summary>
''' Holds a donor's registration, identity, contact and blood group fields. There is no constructor,
''' so strings start as Nothing, dates as Date.MinValue and numbers as zero.
''' </summary>
Public NotInheritable Class BloodBankDonorDto
    Inherits DTO

    Public Property RegDate As Date
    Public Property DonorType As String
    Public Property camp As String
    Public Property DonorCode As String
    Public Property Salution As String
    Public Property DonorName As String
    Public Property Gender As String
    Public Property DOB As Date
    ''' <summary>
    ''' Stored separately from DOB, and nothing here derives one from the other, so callers must
    ''' keep them consistent.
    ''' </summary>
    Public Property age As Integer
    Public Property Address1 As String
    Public Property Street_Add2 As String
    Public Property Location_Add3 As String
    Public Property City_Add4 As String
    Public Property Nationality As String
    Public Property NC_CODE As String
    Public Property ST_CODE As String
    Public Property Occupation As String
    ''' <summary>
    ''' Married, RelationStatus and PatientStatus are Char rather than String, so each holds exactly
    ''' one character and defaults to the null character.
    ''' </summary>
    Public Property Married As Char
    Public Property RelationStatus As Char
    Public Property Relation As String
    Public Property PatientStatus As Char
    Public Property PatientID As String
    Public Property Mobile As String
    Public Property LandPhone As String
    Public Property WorkPhone As String
    Public Property Email As String
    Public Property Weight As Double
    Public Property BloodGroup As String
    Public Property User As String
    Public Property NameBloodGroup As String
    Public Property RHtypeBloodGroup As String
    Public Property MemberID As String
    Public Property Regptno As String

End Class
