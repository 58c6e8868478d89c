''' <summary>
''' Sealed DTO subclass holding one family-history entry: a PtNo, status and reason strings for
''' father and mother, living and deceased counts for brothers and sisters with one reason string
''' each, and an EntryDate. Every property is a plain get/set. Counts are not checked for negatives,
''' and nothing ties a reason string to a nonzero count. The other text fields start as "" and
''' counts at 0, while PtNo starts as Nothing and EntryDate as the Date default.
''' </summary>
Public NotInheritable Class FamilyHistoryDto : Inherits DTO

        ''' <summary>
        ''' PtNo is the only string without an initializer, so it reads Nothing while every other
        ''' text field reads "".
        ''' </summary>
        Private _PtNo As String
        Private _FathersLiveDiceaseStatus As String = ""
        Private _FathersDiceasedReason As String = ""
        Private _MothersLiveDiceaseStatus As String = ""
        Private _MothersDiceasedReason As String = ""
        ''' <summary>
        ''' The counts are Int32 and start at 0. A negative value, or a deceased count with no
        ''' matching reason, is stored as given.
        ''' </summary>
        Private _NumberOfLivingBros As Int32 = 0
        Private _NumberOfDiceasedBros As Int32 = 0
        Private _BrothersDiceasedReason As String = ""
        Private _NumberOfLivingSrs As Int32 = 0
        Private _NumberOfDiceasedSrs As Int32 = 0
        Private _SistersDiceasedReason As String = ""
        ''' <summary>
        ''' Date is a value type, so an unassigned EntryDate holds Date.MinValue rather than
        ''' Nothing. Comparing it with Nothing in Visual Basic tests for that same value.
        ''' </summary>
        Private _EntryDate As Date

    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(ByVal Value As String)
            _PtNo = Value
        End Set
    End Property

    Public Property FathersLiveDiceaseStatus() As String
        Get
            Return _FathersLiveDiceaseStatus
        End Get
        Set(ByVal Value As String)
            _FathersLiveDiceaseStatus = Value
        End Set
    End Property

    Public Property FathersDiceasedReason() As String
        Get
            Return _FathersDiceasedReason
        End Get
        Set(ByVal Value As String)
            _FathersDiceasedReason = Value
        End Set
    End Property

    Public Property MothersLiveDiceaseStatus() As String
        Get
            Return _MothersLiveDiceaseStatus
        End Get
        Set(ByVal Value As String)
            _MothersLiveDiceaseStatus = Value
        End Set
    End Property

    Public Property MothersDiceasedReason() As String
        Get
            Return _MothersDiceasedReason
        End Get
        Set(ByVal Value As String)
            _MothersDiceasedReason = Value
        End Set
    End Property

    Public Property NumberOfLivingBros() As Int32
        Get
            Return _NumberOfLivingBros
        End Get
        Set(ByVal Value As Int32)
            _NumberOfLivingBros = Value
        End Set
    End Property

    ''' <summary>
    ''' Deceased counts are independent of living counts, and no total is computed or checked.
    ''' </summary>
    Public Property NumberOfDiceasedBros() As Int32
        Get
            Return _NumberOfDiceasedBros
        End Get
        Set(ByVal Value As Int32)
            _NumberOfDiceasedBros = Value
        End Set
    End Property

    Public Property BrothersDiceasedReason() As String
        Get
            Return _BrothersDiceasedReason
        End Get
        Set(ByVal Value As String)
            _BrothersDiceasedReason = Value
        End Set
    End Property

    Public Property NumberOfLivingSrs() As Int32
        Get
            Return _NumberOfLivingSrs
        End Get
        Set(ByVal Value As Int32)
            _NumberOfLivingSrs = Value
        End Set
    End Property

    Public Property NumberOfDiceasedSrs() As Int32
        Get
            Return _NumberOfDiceasedSrs
        End Get
        Set(ByVal Value As Int32)
            _NumberOfDiceasedSrs = Value
        End Set
    End Property

    Public Property SistersDiceasedReason() As String
        Get
            Return _SistersDiceasedReason
        End Get
        Set(ByVal Value As String)
            _SistersDiceasedReason = Value
        End Set
    End Property

    Public Property EntryDate() As Date
        Get
            Return _EntryDate
        End Get
        Set(ByVal Value As Date)
            _EntryDate = Value
        End Set
    End Property
End Class
