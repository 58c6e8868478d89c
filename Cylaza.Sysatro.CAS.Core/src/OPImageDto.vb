''' <summary>
''' Holds the values for one stored image as read/write properties over private fields, with no
''' checks in any setter. Every String field starts as an empty string, so a property that was never
''' set reads as "" rather than Nothing, though a caller can still assign Nothing. slno (Integer)
''' and imageSlno (Double) start at 0. PatientFileSize is held as text, so any arithmetic on the
''' size needs a parse first. imagePath and FileName are separate fields and nothing keeps them in
''' step, so setting one leaves the other unchanged.
''' </summary>
Public NotInheritable Class OPImageDto
    Inherits DTO

#Region "Variables"

    Private _slno As Integer
    Private _imagePath As String = ""
    Private _PatientFileSize As String = ""
    Private _PatientFileType As String = ""
    Private _FileName As String = ""
    Private _imageSlno As Double
    Private _VisitNo As String = ""
    Private _IpNo As String = ""
    Private _DoCode As String = ""
    Private _PatientNo As String = ""
    Private _sRemarks As String = ""

#End Region

#Region "Properties"

    Public Property slno() As Integer
        Get
            Return _slno
        End Get
        Set(ByVal value As Integer)
            _slno = value
        End Set
    End Property

    Public Property imagePath() As String
        Get
            Return _imagePath
        End Get
        Set(ByVal value As String)
            _imagePath = value
        End Set
    End Property
    Public Property PatientFileSize() As String
        Get
            Return _PatientFileSize
        End Get
        Set(ByVal value As String)
            _PatientFileSize = value
        End Set
    End Property
    Public Property PatientFileType() As String
        Get
            Return _PatientFileType
        End Get
        Set(ByVal value As String)
            _PatientFileType = value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    Public Property imageSlno() As Double
        Get
            Return _imageSlno
        End Get
        Set(ByVal value As Double)
            _imageSlno = value
        End Set
    End Property
    Public Property VisitNo() As String
        Get
            Return _VisitNo
        End Get
        Set(ByVal value As String)
            _VisitNo = value
        End Set
    End Property
    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property
    Public Property sRemarks() As String
        Get
            Return _sRemarks
        End Get
        Set(ByVal value As String)
            _sRemarks = value
        End Set
    End Property

#End Region
End Class
