''' <summary>
''' Holds one per-column change: a column name, its old and new values, a column description and
''' EDN_SLNO, all as strings. patienteditlog keeps lists of these in pateditdetlist and CformList.
''' Every field starts as "", so unset values read as empty rather than Nothing. Nothing here checks
''' whether the old and new values differ; callers decide which columns to record.
''' </summary>
Public Class patienteditdetllog
    Private _EDN_SLNO As String = ""
    Public Property EDN_SLNO() As String
        Get
            Return _EDN_SLNO
        End Get
        Set(ByVal Value As String)
            _EDN_SLNO = Value
        End Set
    End Property
    Private _EDC_COLUMN As String = ""
    Public Property EDC_COLUMN() As String
        Get
            Return _EDC_COLUMN
        End Get
        Set(ByVal Value As String)
            _EDC_COLUMN = Value
        End Set
    End Property
    Private _EDC_VALUEOLD As String = ""
    Public Property EDC_VALUEOLD() As String
        Get
            Return _EDC_VALUEOLD
        End Get
        Set(ByVal Value As String)
            _EDC_VALUEOLD = Value
        End Set
    End Property
    Private _EDC_VALUENEW As String = ""
    Public Property EDC_VALUENEW() As String
        Get
            Return _EDC_VALUENEW
        End Get
        Set(ByVal Value As String)
            _EDC_VALUENEW = Value
        End Set
    End Property
    Private _EDC_COLUMNDESC As String = ""
    Public Property EDC_COLUMNDESC() As String
        Get
            Return _EDC_COLUMNDESC
        End Get
        Set(ByVal Value As String)
            _EDC_COLUMNDESC = Value
        End Set
    End Property

End Class
