''' <summary>
''' A mutable record of a request's details that inherits DTO, where each property stores and
''' returns its private field and nothing validates or relates the values.
''' </summary>
Public Class MRIRequestDTO
    Inherits DTO
    ''' <summary>
    ''' Ptno, Visitno and Docode share names with ConsentDto properties but are separate fields, so
    ''' setting them here affects only this object.
    ''' </summary>
    Private _Ptno As String
    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(ByVal value As String)
            _Ptno = value
        End Set
    End Property
    Private _Visitno As String
    Public Property Visitno() As String
        Get
            Return _Visitno
        End Get
        Set(ByVal value As String)
            _Visitno = value
        End Set
    End Property
    Private _Docode As String
    Public Property Docode() As String
        Get
            Return _Docode
        End Get
        Set(ByVal value As String)
            _Docode = value
        End Set
    End Property
    ''' <summary>
    ''' ReqDate and AppDate read as DateTime.MinValue until set, and no order between them is
    ''' checked, so an AppDate before ReqDate is kept as given.
    ''' </summary>
    Private _ReqDate As DateTime
    Public Property ReqDate() As DateTime
        Get
            Return _ReqDate
        End Get
        Set(ByVal value As DateTime)
            _ReqDate = value
        End Set
    End Property
    Private _AppDate As DateTime
    Public Property AppDate() As DateTime
        Get
            Return _AppDate
        End Get
        Set(ByVal value As DateTime)
            _AppDate = value
        End Set
    End Property
    ''' <summary>
    ''' ClinicalFindings, Diagnosis, Implant and Other start as Nothing and take any string, and no
    ''' trimming or length check happens here.
    ''' </summary>
    Private _ClinicalFindings As String
    Public Property ClinicalFindings() As String
        Get
            Return _ClinicalFindings
        End Get
        Set(ByVal value As String)
            _ClinicalFindings = value
        End Set
    End Property
    Private _Diagnosis As String
    Public Property Diagnosis() As String
        Get
            Return _Diagnosis
        End Get
        Set(ByVal value As String)
            _Diagnosis = value
        End Set
    End Property
    Private _Implant As String
    Public Property Implant() As String
        Get
            Return _Implant
        End Get
        Set(ByVal value As String)
            _Implant = value
        End Set
    End Property
    Private _Other As String
    Public Property Other() As String
        Get
            Return _Other
        End Get
        Set(ByVal value As String)
            _Other = value
        End Set
    End Property
End Class
