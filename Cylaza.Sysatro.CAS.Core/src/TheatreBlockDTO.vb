''' <summary>
''' Holds one record's values (a serial, two codes, a BkFrom/BkTo time pair, remarks and a mode) and
''' cannot be subclassed. The three remark strings start as empty strings, while BkSlno, ThCode,
''' TabCode and Mode start as Nothing. No setter checks its value.
''' </summary>
Public NotInheritable Class TheatreBlockDTO
    Inherits DTO

#Region "Declaration"

#Region "Default Constructor"
    Public Sub New()
    End Sub

#End Region

    Private _BkSlno As String
    Private _ThCode As String
    Private _TabCode As String
    ''' <summary>
    ''' BkFrom and BkTo are stored independently, with no check that BkFrom comes before BkTo. Each
    ''' holds Date.MinValue until assigned.
    ''' </summary>
    Private _BkFrom As Date
    Private _BkTo As Date
    Private _BkRemarks As String = ""
    Private _RelRemarks As String = ""
    ''' <summary>
    ''' Mode is free text, and no set of allowed values is enforced here.
    ''' </summary>
    Private _Mode As String
  
#End Region

#Region "Properties"
    Public Property BkSlno() As String
        Get
            Return _BkSlno
        End Get
        Set(ByVal value As String)
            _BkSlno = value
        End Set
    End Property

    Public Property ThCode() As String
        Get
            Return _ThCode
        End Get
        Set(ByVal value As String)
            _ThCode = value
        End Set
    End Property

    Public Property TabCode() As String
        Get
            Return _TabCode
        End Get
        Set(ByVal value As String)
            _TabCode = value
        End Set
    End Property

    Public Property BkFrom() As Date
        Get
            Return _BkFrom
        End Get
        Set(ByVal value As Date)
            _BkFrom = value
        End Set
    End Property

    Public Property BkTo() As Date
        Get
            Return _BkTo
        End Get
        Set(ByVal value As Date)
            _BkTo = value
        End Set
    End Property

    Public Property BkRemarks() As String
        Get
            Return _BkRemarks
        End Get
        Set(ByVal value As String)
            _BkRemarks = value
        End Set
    End Property

    Public Property RelRemarks() As String
        Get
            Return _RelRemarks
        End Get
        Set(ByVal value As String)
            _RelRemarks = value
        End Set
    End Property

    Public Property Mode() As String
        Get
            Return _Mode
        End Get
        Set(ByVal value As String)
            _Mode = value
        End Set
    End Property

    ''' <summary>
    ''' Remark is separate from BkRemarks and RelRemarks, so writing one leaves the others
    ''' unchanged.
    ''' </summary>
    Private _Remark As String = ""
    Public Property Remark() As String
        Get
            Return _Remark
        End Get
        Set(ByVal value As String)
            _Remark = value
        End Set
    End Property


#End Region

End Class
