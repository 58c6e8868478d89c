''' <summary>
''' Holds a header record together with its list of IndentpreparationDetailDTO rows, extending DTO,
''' with every property passing straight through to its backing field. String fields start as empty
''' strings rather than Nothing, and the integer starts at zero. The three Date fields have no
''' initializer, so they start at Date.MinValue, and a caller cannot tell an unset date from one
''' deliberately set to that minimum. The detail list is created with the object, so a new header
''' can be filled with Add without first assigning a list.
''' </summary>
Public Class IndentPreparationDto
    Inherits DTO
    Private _INC_SLNO As String = ""
    Private _IN_NO As String = ""
    Private _IND_DATE As Date
    Private _OU_CODE As String = ""
    Private _INC_TYPE As String = ""
    Private _INC_REMARK As String = ""
    Private _INC_CANCEL As String = ""
    Private _US_CODE As String = ""
    Private _ST_CODE As String = ""
    Private _INC_MARK As String = ""
    Private _IND_FINYEAR As String = ""
    Private _INC_MHCODE As String = ""
    Private _INC_MTCODE As String = ""
    ''' <summary>
    ''' INN_ORDERFORDAY is a plain Integer with no range check, so zero, negative or very large
    ''' values are all kept as assigned.
    ''' </summary>
    Private _INN_ORDERFORDAY As Integer = 0
    Private _IND_SALEFROM As Date
    ''' <summary>
    ''' No ordering between IND_SALEFROM and IND_SALETO is enforced. A reversed pair, or one left at
    ''' Date.MinValue, is stored unchanged, and code that computes a span from them must handle
    ''' that.
    ''' </summary>
    Private _IND_SALETO As Date
    Private _INC_REREQUEST As String = ""
    ''' <summary>
    ''' LisDetial's getter returns this same list instance, so adding to or removing from the
    ''' returned list changes this header's rows directly.
    ''' </summary>
    Private _LisDetial As New List(Of IndentpreparationDetailDTO)

    Public Property INC_SLNO As String
        Get
            Return _INC_SLNO
        End Get
        Set(ByVal value As String)
            _INC_SLNO = value
        End Set
    End Property

    Public Property IN_NO As String
        Get
            Return _IN_NO
        End Get
        Set(ByVal value As String)
            _IN_NO = value
        End Set
    End Property

    Public Property IND_DATE As Date
        Get
            Return _IND_DATE
        End Get
        Set(ByVal value As Date)
            _IND_DATE = value
        End Set
    End Property

    Public Property OU_CODE As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
    End Property

    Public Property INC_TYPE As String
        Get
            Return _INC_TYPE
        End Get
        Set(ByVal value As String)
            _INC_TYPE = value
        End Set
    End Property

    Public Property INC_REMARK As String
        Get
            Return _INC_REMARK
        End Get
        Set(ByVal value As String)
            _INC_REMARK = value
        End Set
    End Property

    Public Property INC_CANCEL As String
        Get
            Return _INC_CANCEL
        End Get
        Set(ByVal value As String)
            _INC_CANCEL = value
        End Set
    End Property

    Public Property US_CODE As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Public Property ST_CODE As String
        Get
            Return _ST_CODE
        End Get
        Set(ByVal value As String)
            _ST_CODE = value
        End Set
    End Property

    Public Property INC_MARK As String
        Get
            Return _INC_MARK
        End Get
        Set(ByVal value As String)
            _INC_MARK = value
        End Set
    End Property

    Public Property IND_FINYEAR As String
        Get
            Return _IND_FINYEAR
        End Get
        Set(ByVal value As String)
            _IND_FINYEAR = value
        End Set
    End Property

    Public Property INC_MHCODE As String
        Get
            Return _INC_MHCODE
        End Get
        Set(ByVal value As String)
            _INC_MHCODE = value
        End Set
    End Property

    Public Property INC_MTCODE As String
        Get
            Return _INC_MTCODE
        End Get
        Set(ByVal value As String)
            _INC_MTCODE = value
        End Set
    End Property

    Public Property INN_ORDERFORDAY As Integer
        Get
            Return _INN_ORDERFORDAY
        End Get
        Set(ByVal value As Integer)
            _INN_ORDERFORDAY = value
        End Set
    End Property

    Public Property IND_SALEFROM As Date
        Get
            Return _IND_SALEFROM
        End Get
        Set(ByVal value As Date)
            _IND_SALEFROM = value
        End Set
    End Property

    Public Property IND_SALETO As Date
        Get
            Return _IND_SALETO
        End Get
        Set(ByVal value As Date)
            _IND_SALETO = value
        End Set
    End Property

    Public Property INC_REREQUEST As String
        Get
            Return _INC_REREQUEST
        End Get
        Set(ByVal value As String)
            _INC_REREQUEST = value
        End Set
    End Property

    Public Property LisDetial As List(Of IndentpreparationDetailDTO)
        Get
            Return _LisDetial
        End Get
        Set(ByVal value As List(Of IndentpreparationDetailDTO))
            ' The setter stores the caller's list reference without copying it, so later changes
            ' the caller makes to that list show up here. Assigning Nothing makes LisDetial return
            ' Nothing instead of the empty list created with the object.
            _LisDetial = value
        End Set
    End Property

End Class
