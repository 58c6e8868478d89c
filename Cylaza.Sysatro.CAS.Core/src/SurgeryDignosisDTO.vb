''' <summary>
''' Holds one set of values as plain fields behind get/set properties, with no validation,
''' conversion or computed members, and inherits DTO. Each setter stores its argument as given and
''' each getter returns it unchanged. Any rule about which codes are required or how they relate
''' must be applied by the code that fills and reads the object.
''' </summary>
Public NotInheritable Class SurgeryDignosisDTO
    Inherits DTO


#Region "Declaration"

#Region "Default Constructor"
    Public Sub New()
    End Sub

#End Region
 
    ''' <summary>
    ''' The six String fields start as Nothing, not an empty string, so a reader that concatenates
    ''' or trims them must handle an unset value.
    ''' </summary>
    Private _SrSlno As String
    Private _TbSlno As String
    Private _Ptno As String
    Private _SrCode As String
    Private _ICCode As String
    Private _ICCVersion As String
    ''' <summary>
    ''' The Integer fields read 0 until assigned, and nothing here limits them to particular values.
    ''' </summary>
    Private _SdnReport As Integer
    Private _SdnPrimary As Integer
#End Region

#Region "Properties"

    Public Property SrSlno() As String
        Get
            Return _SrSlno
        End Get
        Set(ByVal value As String)
            _SrSlno = value
        End Set
    End Property

    Public Property TbSlno() As String
        Get
            Return _TbSlno
        End Get
        Set(ByVal value As String)
            _TbSlno = value
        End Set
    End Property

    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(ByVal value As String)
            _Ptno = value
        End Set
    End Property

    Public Property SrCode() As String
        Get
            Return _SrCode
        End Get
        Set(ByVal value As String)
            _SrCode = value
        End Set
    End Property

    Public Property ICCode() As String
        Get
            Return _ICCode
        End Get
        Set(ByVal value As String)
            _ICCode = value
        End Set
    End Property

    Public Property ICCVersion() As String
        Get
            Return _ICCVersion
        End Get
        Set(ByVal value As String)
            _ICCVersion = value
        End Set
    End Property

    Public Property SdnReport() As Integer
        Get
            Return _SdnReport
        End Get
        Set(ByVal value As Integer)
            _SdnReport = value
        End Set
    End Property

    Public Property SdnPrimary() As Integer
        Get
            Return _SdnPrimary
        End Get
        Set(ByVal value As Integer)
            _SdnPrimary = value
        End Set
    End Property

#End Region

End Class
