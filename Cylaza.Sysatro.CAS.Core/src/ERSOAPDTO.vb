''' <summary>
''' Holds one record of free-text notes (complaint, present illness, past history, systemic and
''' local examination, impression, treatment, plan, consultation, reason and progress notes) for a
''' VisitSlno, PtNo and DoCode. It also holds a list of ERAllergySymptomsDTO entries, and the second
''' class in the file defines one such entry. Both classes are plain properties over private fields
''' with no logic. Most text starts as Nothing; DocConsultation, ConsultationNotes, Triage and
''' byDoctor start as empty strings, and the list starts as a new empty list.
''' </summary>
Public Class ERSOAPDTO

    Private _VisitSlno As String
    ''' <summary>
    ''' This and the other Property members of both classes have no access modifier, so they are
    ''' Public.
    ''' </summary>
    Property VisitSlno() As String
        Get
            Return _VisitSlno
        End Get
        Set(ByVal value As String)
            _VisitSlno = value
        End Set
    End Property

    Private _DoCode As String
    Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    Private _PtNo As String
    Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(ByVal value As String)
            _PtNo = value
        End Set
    End Property

    Private _Complaint As String
    Property Complaint() As String
        Get
            Return _Complaint
        End Get
        Set(ByVal value As String)
            _Complaint = value
        End Set
    End Property

    Private _PresentIll As String
    Property PresentIll() As String
        Get
            Return _PresentIll
        End Get
        Set(ByVal value As String)
            _PresentIll = value
        End Set
    End Property

    Private _PastHistory As String
    Property PastHistory() As String
        Get
            Return _PastHistory
        End Get
        Set(ByVal value As String)
            _PastHistory = value
        End Set
    End Property

    Private _Systemic As String
    Property Systemic() As String
        Get
            Return _Systemic
        End Get
        Set(ByVal value As String)
            _Systemic = value
        End Set
    End Property

    Private _LocalExm As String
    Property LocalExm() As String
        Get
            Return _LocalExm
        End Get
        Set(ByVal value As String)
            _LocalExm = value
        End Set
    End Property

    Private _Impression As String
    Property Impression() As String
        Get
            Return _Impression
        End Get
        Set(ByVal value As String)
            _Impression = value
        End Set
    End Property

    Private _Treatment As String
    Property Treatment() As String
        Get
            Return _Treatment
        End Get
        Set(ByVal value As String)
            _Treatment = value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic ignores case, so callers can write Plan or plan for this property.
    ''' </summary>
    Private _plan As String
    Property plan() As String
        Get
            Return _plan
        End Get
        Set(ByVal value As String)
            _plan = value
        End Set
    End Property

    Private _Consultation As String
    Property Consultation() As String
        Get
            Return _Consultation
        End Get
        Set(ByVal value As String)
            _Consultation = value
        End Set
    End Property

    Private _Reason As String
    Property Reason() As String
        Get
            Return _Reason
        End Get
        Set(ByVal value As String)
            _Reason = value
        End Set
    End Property
    Private _ProgressNotes As String
    Property ProgressNotes() As String
        Get
            Return _ProgressNotes
        End Get
        Set(ByVal value As String)
            _ProgressNotes = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as a string rather than a Boolean, so any value is accepted; nothing here ties it to
    ''' whether lstAllergySymptoms has entries.
    ''' </summary>
    Private _IsAllergic As String
    Property IsAllergic() As String
        Get
            Return _IsAllergic
        End Get
        Set(ByVal value As String)
            _IsAllergic = value
        End Set
    End Property

    Private _DocConsultation As String = ""
    Property DocConsultation() As String
        Get
            Return _DocConsultation
        End Get
        Set(ByVal value As String)
            _DocConsultation = value
        End Set
    End Property
    Private _ConsultationNotes As String = ""
    Property ConsultationNotes() As String
        Get
            Return _ConsultationNotes
        End Get
        Set(ByVal value As String)
            _ConsultationNotes = value
        End Set
    End Property

    ''' <summary>
    ''' Created with the instance so callers can add entries at once without a null check. The
    ''' getter hands out this same list, so changes made through it change this object's entries.
    ''' </summary>
    Private _lstAllergySymptoms As New List(Of ERAllergySymptomsDTO)
    Public Property lstAllergySymptoms() As List(Of ERAllergySymptomsDTO)
        Get
            Return _lstAllergySymptoms
        End Get
        Set(ByVal value As List(Of ERAllergySymptomsDTO))
            ' Replaces the whole list; assigning Nothing makes later reads return Nothing, and any
            ' caller that then adds an entry fails.
            _lstAllergySymptoms = value
        End Set
    End Property
End Class
Public Class ERAllergySymptomsDTO
    Private _ERDescription As String
    Private _Triage As String = ""
    Private _byDoctor As String = ""
    Property ERDescription() As String
        Get
            Return _ERDescription
        End Get
        Set(ByVal value As String)
            _ERDescription = value
        End Set
    End Property
    Property Triage() As String
        Get
            Return _Triage
        End Get
        Set(ByVal value As String)
            _Triage = value
        End Set
    End Property
    Property byDoctor() As String
        Get
            Return _byDoctor
        End Get
        Set(ByVal value As String)
            _byDoctor = value
        End Set
    End Property

End Class
