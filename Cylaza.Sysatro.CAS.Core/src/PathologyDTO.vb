''' <summary>
''' Collects the details of one pathology request as a mutable object that inherits DTO: specimen,
''' diagnosis, clinical and radiology findings, biopsy flags with their detail text, request type
''' and keys. InvestigationDto holds instances in its lstPathology list, so one investigation can
''' carry any number of them, including none. Every property is a plain accessor with no validation.
''' Strings start as Nothing, numbers at 0, flags at False and Pathdate at DateTime.MinValue.
''' </summary>
Public Class PathologyDTO
    Inherits DTO
    ''' <summary>
    ''' PACode and OPNKEY are Integers, so an unset value reads as 0 and cannot be told apart from a
    ''' real 0.
    ''' </summary>
    Private _PACode As Integer
    Public Property PACode() As Integer
        Get
            Return _PACode
        End Get
        Set(ByVal value As Integer)
            _PACode = value
        End Set
    End Property

    Private _Specimen As String
    Public Property Specimen() As String
        Get
            Return _Specimen
        End Get
        Set(ByVal value As String)
            _Specimen = value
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

    Private _ClinicalDetail As String
    Public Property ClinicalDetail() As String
        Get
            Return _ClinicalDetail
        End Get
        Set(ByVal value As String)
            _ClinicalDetail = value
        End Set
    End Property

    Private _Radiologyfinding As String
    Public Property Radiologyfinding() As String
        Get
            Return _Radiologyfinding
        End Get
        Set(ByVal value As String)
            _Radiologyfinding = value
        End Set
    End Property

    Private _PreOperativeFind As String
    Public Property PreOperativeFind() As String
        Get
            Return _PreOperativeFind
        End Get
        Set(ByVal value As String)
            _PreOperativeFind = value
        End Set
    End Property

    ''' <summary>
    ''' IsPrevBiopsy and PrevBiopsyDetail are set independently, and clearing the flag leaves any
    ''' detail text in place, so readers should check the flag before using the detail.
    ''' </summary>
    Private _IsPrevBiopsy As Boolean
    Public Property IsPrevBiopsy() As Boolean
        Get
            Return _IsPrevBiopsy
        End Get
        Set(ByVal value As Boolean)
            _IsPrevBiopsy = value
        End Set
    End Property

    Private _PrevBiopsyDetail As String
    Public Property PrevBiopsyDetail() As String
        Get
            Return _PrevBiopsyDetail
        End Get
        Set(ByVal value As String)
            _PrevBiopsyDetail = value
        End Set
    End Property

    ''' <summary>
    ''' The same pairing holds for IsfutureBiopsy and futureBiopsyDetail: neither property updates
    ''' the other.
    ''' </summary>
    Private _IsfutureBiopsy As Boolean
    Public Property IsfutureBiopsy() As Boolean
        Get
            Return _IsfutureBiopsy
        End Get
        Set(ByVal value As Boolean)
            _IsfutureBiopsy = value
        End Set
    End Property

    Private _futureBiopsyDetail As String
    Public Property futureBiopsyDetail() As String
        Get
            Return _futureBiopsyDetail
        End Get
        Set(ByVal value As String)
            _futureBiopsyDetail = value
        End Set
    End Property

    Private _haematologyDetail As String
    Public Property haematologyDetail() As String
        Get
            Return _haematologyDetail
        End Get
        Set(ByVal value As String)
            _haematologyDetail = value
        End Set
    End Property

    Private _Comments As String
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    ''' <summary>
    ''' Pathdate reads as DateTime.MinValue until assigned, the same as an explicitly stored
    ''' MinValue.
    ''' </summary>
    Private _Pathdate As DateTime
    Public Property Pathdate() As DateTime
        Get
            Return _Pathdate
        End Get
        Set(ByVal value As DateTime)
            _Pathdate = value
        End Set
    End Property
    Private _PatType As String
    Public Property PatType() As String
        Get
            Return _PatType
        End Get
        Set(ByVal value As String)
            _PatType = value
        End Set
    End Property

    ''' <summary>
    ''' VisitOrIPNo is one string whatever PatType holds, and this class does not check that the two
    ''' agree.
    ''' </summary>
    Private _VisitOrIPNo As String
    Public Property VisitOrIPNo() As String
        Get
            Return _VisitOrIPNo
        End Get
        Set(ByVal value As String)
            _VisitOrIPNo = value
        End Set
    End Property

    ''' <summary>
    ''' RequestType is a free string, and no allowed values are checked.
    ''' </summary>
    Private _RequestType As String
    Public Property RequestType() As String
        Get
            Return _RequestType
        End Get
        Set(ByVal value As String)
            _RequestType = value
        End Set
    End Property

    ''' <summary>
    ''' This ProcedureCode is separate from InvestigationDto.ProcedureCode, and adding this object
    ''' to an investigation's lstPathology neither fills nor checks it.
    ''' </summary>
    Private _ProcedureCode As String
    Public Property ProcedureCode() As String
        Get
            Return _ProcedureCode
        End Get
        Set(ByVal value As String)
            _ProcedureCode = value
        End Set
    End Property

    Private _OPNKEY As Integer
    Public Property OPNKEY() As Integer
        Get
            Return _OPNKEY
        End Get
        Set(ByVal value As Integer)
            _OPNKEY = value
        End Set
    End Property
End Class
