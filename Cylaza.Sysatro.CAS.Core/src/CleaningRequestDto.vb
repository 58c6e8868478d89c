''' <summary>
''' Holds one request record with explicit backing fields and pass-through properties; setters store
''' values as given with no checks, and the class inherits DTO without adding methods.
''' </summary>
Public Class CleaningRequestDto
    Inherits DTO

    ''' <summary>
    ''' _cReqNo, _sEmpId, _sCleanedBy, _sReqDep, _sCleanedLocation, _sRemarks and _sbedcode have no
    ''' initializer, so each is Nothing until set, while the fields from _MH_CODE down start as
    ''' empty strings.
    ''' </summary>
    Private _cReqNo As String
    Public Property cReqNo As String
        Get
            Return _cReqNo
        End Get
        Set(value As String)
            _cReqNo = value
        End Set
    End Property

    Private _sEmpId As String
    Public Property sEmpId As String
        Get
            Return _sEmpId
        End Get
        Set(value As String)
            _sEmpId = value
        End Set
    End Property

    ''' <summary>
    ''' Both DateTime fields read as DateTime.MinValue until set, and no rule ties dtCleanedDate to
    ''' dtReqDate.
    ''' </summary>
    Private _dtCleanedDate As DateTime
    Public Property dtCleanedDate As DateTime
        Get
            Return _dtCleanedDate
        End Get
        Set(value As DateTime)
            _dtCleanedDate = value
        End Set
    End Property

    Private _sCleanedBy As String
    Public Property sCleanedBy As String
        Get
            Return _sCleanedBy
        End Get
        Set(value As String)
            _sCleanedBy = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "P"; the setter accepts any Char, not only the codes listed on the property, so
    ''' callers must keep the value within that set.
    ''' </summary>
    Private _cStatus As Char = "P"
    Public Property cStatus As Char ' P>>Pending/Y>> Cleaned/N>>Rejected/C>>Cancelled
        Get
            Return _cStatus
        End Get
        Set(value As Char)
            _cStatus = value
        End Set
    End Property

    Private _dtReqDate As DateTime
    Public Property dtReqDate As DateTime
        Get
            Return _dtReqDate
        End Get
        Set(value As DateTime)
            _dtReqDate = value
        End Set
    End Property

    Private _sReqDep As String
    Public Property sReqDep As String
        Get
            Return _sReqDep
        End Get
        Set(value As String)
            _sReqDep = value
        End Set
    End Property

    Private _sCleanedLocation As String
    Public Property sCleanedLocation As String
        Get
            Return _sCleanedLocation
        End Get
        Set(value As String)
            _sCleanedLocation = value
        End Set
    End Property

    Private _sRemarks As String
    Public Property sRemarks As String
        Get
            Return _sRemarks
        End Get
        Set(value As String)
            _sRemarks = value
        End Set
    End Property


    Private _sbedcode As String
    Public Property sbedcode As String
        Get
            Return _sbedcode
        End Get
        Set(value As String)
            _sbedcode = value
        End Set
    End Property


    ''' <summary>
    ''' Starts as a single space rather than empty, so String.IsNullOrEmpty reports it as filled
    ''' while String.IsNullOrWhiteSpace reports it as blank.
    ''' </summary>
    Private _sReason As String = " "
    Public Property sReason As String
        Get
            Return _sReason
        End Get
        Set(value As String)
            _sReason = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "L" and, like cStatus, accepts any Char through the setter.
    ''' </summary>
    Private _cPriority As Char = "L"
    Public Property cPriority As Char
        Get
            Return _cPriority
        End Get
        Set(value As Char)
            _cPriority = value
        End Set
    End Property

    Private _MH_CODE As String = ""
    Public Property MH_CODE As String
        Get
            Return _MH_CODE
        End Get
        Set(value As String)
            _MH_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' ReqFrom is stored as given with no check on its contents.
    ''' </summary>
    Private _ReqFrom As String = ""
    Public Property ReqFrom As String
        Get
            Return _ReqFrom
        End Get
        Set(value As String)
            _ReqFrom = value
        End Set
    End Property

    ''' <summary>
    ''' DoCode and ipno default to empty strings, so a blank value and an unset one look the same.
    ''' </summary>
    Private _DoCode As String = ""
    Public Property DoCode As String
        Get
            Return _DoCode
        End Get
        Set(value As String)
            _DoCode = value
        End Set
    End Property

    Private _ipno As String = ""
    Public Property ipno As String
        Get
            Return _ipno
        End Get
        Set(value As String)
            _ipno = value
        End Set
    End Property
End Class
