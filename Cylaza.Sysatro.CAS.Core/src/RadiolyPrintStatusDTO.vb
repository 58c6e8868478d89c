''' <summary>
''' Holds five String values as plain properties with no defaults, so each reads Nothing until
''' assigned.
''' </summary>
Public Class RadiolyPrintStatusDTO

    Private _BmcSlno As String
    Private _PdCode As String
    Private _UsCode As String
    Private _BmcCnt As String
    ''' <summary>
    ''' ScanNo is a String here, as in the report-return class, but an Integer in the main result
    ''' class and a Double in the verification class, so converting a non-numeric value back with
    ''' CInt or CDbl throws.
    ''' </summary>
    Private _ScanNo As String

    Public Property BmcSlno As String
        Get
            Return _BmcSlno
        End Get
        Set(value As String)
            _BmcSlno = value
        End Set
    End Property

    Public Property PdCode As String
        Get
            Return _PdCode
        End Get
        Set(value As String)
            _PdCode = value
        End Set
    End Property

    Public Property UsCode As String
        Get
            Return _UsCode
        End Get
        Set(value As String)
            _UsCode = value
        End Set
    End Property

    Public Property BmcCnt As String
        Get
            Return _BmcCnt
        End Get
        Set(value As String)
            _BmcCnt = value
        End Set
    End Property

    Public Property ScanNo As String
        Get
            Return _ScanNo
        End Get
        Set(value As String)
            _ScanNo = value
        End Set
    End Property
End Class
