''' <summary>
''' Holds five String values (NewDocCode, OldDocCode, TransSlNo, InPatientNo and TransDate) and
''' inherits DTO. Every field reads Nothing until set. Nothing here checks that NewDocCode and
''' OldDocCode differ.
''' </summary>
Public Class TransferDoctorDto
    Inherits DTO

#Region "Declaration"
#Region "Default Constructor"
    Public Sub New()
    End Sub
#End Region
    Private _NewDocCode As String
    Public Property NewDocCode() As String
        Get
            Return _NewDocCode
        End Get
        Set(ByVal value As String)
            _NewDocCode = value
        End Set
    End Property

    Private _TransSlNo As String
    Public Property TransSlNo() As String
        Get
            Return _TransSlNo
        End Get
        Set(ByVal value As String)
            _TransSlNo = value
        End Set
    End Property

    Private _InPatientNo As String
    Public Property InPatientNo() As String
        Get
            Return _InPatientNo
        End Get
        Set(ByVal value As String)
            _InPatientNo = value
        End Set
    End Property

    Private _OldDocCode As String
    Public Property OldDocCode() As String
        Get
            Return _OldDocCode
        End Get
        Set(ByVal value As String)
            _OldDocCode = value
        End Set
    End Property
    ''' <summary>
    ''' TransDate is kept as a String, so its format is whatever the caller supplies and no date
    ''' parsing happens here.
    ''' </summary>
    Private _TransDate As String
    Public Property TransDate() As String
        Get
            Return _TransDate
        End Get
        Set(ByVal value As String)
            _TransDate = value
        End Set
    End Property

#End Region

End Class
