''' <summary>
''' Holds one family disease history entry for a patient: its serial, the patient number, the
''' disease serial, a relation code, the diagnosis and death ages, remarks and an entry date. It is
''' NotInheritable and extends DTO, and each property only stores and returns its field without
''' checks. RelationCode and Remarks start as empty strings, but PtNo starts as Nothing. The ages
''' start at 0 and EntryDate at DateTime.MinValue, so an unset age reads the same as an age of zero.
''' </summary>
Public NotInheritable Class FamilyDiseaseHistoryDto
    Inherits DTO

    Private _FDHistorySlNo As Long
    Private _PtNo As String
    Private _DiseaseSlNo As Long
    Private _RelationCode As String = ""
    Private _DiagnosisAge As Integer
    Private _DeathAge As Integer
    Private _Remarks As String = ""
    Private _EntryDate As DateTime

    'encapsulation
    Public Property FDHistorySlNo() As Long
        Set(value As Long)
            _FDHistorySlNo = value
        End Set
        Get
            Return _FDHistorySlNo
        End Get
    End Property

    Public Property PtNo() As String
        Set(value As String)
            _PtNo = value
        End Set
        Get
            Return _PtNo
        End Get
    End Property

    Public Property DiseaseSlNo() As Long
        Set(value As Long)
            _DiseaseSlNo = value
        End Set
        Get
            Return _DiseaseSlNo
        End Get
    End Property

    Public Property RelationCode() As String
        Set(value As String)
            _RelationCode = value
        End Set
        Get
            Return _RelationCode
        End Get
    End Property

    Public Property DiagnosisAge() As Integer
        Set(value As Integer)
            _DiagnosisAge = value
        End Set
        Get
            Return _DiagnosisAge
        End Get
    End Property

    Public Property DeathAge() As Integer
        Set(value As Integer)
            _DeathAge = value
        End Set
        Get
            Return _DeathAge
        End Get
    End Property

    Public Property Remarks() As String
        Set(value As String)
            _Remarks = value
        End Set
        Get
            Return _Remarks
        End Get
    End Property

    Public Property EntryDate() As DateTime
        Set(value As DateTime)
            _EntryDate = value
        End Set
        Get
            Return _EntryDate
        End Get
    End Property
End Class
