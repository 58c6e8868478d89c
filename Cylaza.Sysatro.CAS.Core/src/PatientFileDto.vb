' Carries the values that describe one stored file and the record around it: names, type, size,
' dates, age parts and several string keys. It adds these properties to the members it inherits
' from DTO, and each property only reads and writes its backing field. Most String fields start as
' Nothing, but CvSlno and TrSlno start as an empty string, so a caller reading a fresh instance
' must handle both cases. Integer fields start at 0 and Date fields at Date.MinValue.
Option Strict On
Public Class PatientFileDto
    Inherits DTO
    Private _PatientFileName As String
    Public Property PatientFileName() As String
        Get
            Return _PatientFileName
        End Get
        Set(value As String)
            _PatientFileName = value
        End Set
    End Property

    Private _PatientDescription As String
    Public Property PatientDescription() As String
        Get
            Return _PatientDescription
        End Get
        Set(value As String)
            _PatientDescription = value
        End Set
    End Property

    Private _PatientFileType As String
    Public Property PatientFileType() As String
        Get
            Return _PatientFileType
        End Get
        Set(value As String)
            _PatientFileType = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer cannot hold a value above 2,147,483,647, and converting a larger Long with CInt
    ''' throws an OverflowException.
    ''' </summary>
    Private _PatientFileSize As Integer
    Public Property PatientFileSize() As Integer
        Get
            Return _PatientFileSize
        End Get
        Set(value As Integer)
            _PatientFileSize = value
        End Set
    End Property

    Private _PtNo As String
    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(value As String)
            _PtNo = value
        End Set
    End Property

    Private _DocumentDate As Date
    Public Property DocumentDate() As Date
        Get
            Return _DocumentDate
        End Get
        Set(value As Date)
            _DocumentDate = value
        End Set
    End Property

    Private _PatienntFileId As String
    Public Property PatienntFileId() As String
        Get
            Return _PatienntFileId
        End Get
        Set(value As String)
            _PatienntFileId = value
        End Set
    End Property

    Private _DocCode As String
    Public Property DocCode() As String
        Get
            Return _DocCode
        End Get
        Set(value As String)
            _DocCode = value
        End Set
    End Property

    Private _VisitSlno As String
    Public Property VisitSlno() As String
        Get
            Return _VisitSlno
        End Get
        Set(value As String)
            _VisitSlno = value
        End Set
    End Property

    Private _IpNo As String
    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(value As String)
            _IpNo = value
        End Set
    End Property

    ''' <summary>
    ''' physlno and ftpFilePathID are Integers that default to 0, so a 0 on a fresh instance cannot
    ''' be told apart from an explicitly assigned 0.
    ''' </summary>
    Private _physlno As Integer
    Public Property physlno() As Integer
        Get
            Return _physlno
        End Get
        Set(value As Integer)
            _physlno = value
        End Set
    End Property

    Private _ftpFileName As String
    Public Property ftpFileName() As String
        Get
            Return _ftpFileName
        End Get
        Set(value As String)
            _ftpFileName = value
        End Set
    End Property

    Private _ftpFilePathID As Integer
    Public Property ftpFilePathID() As Integer
        Get
            Return _ftpFilePathID
        End Get
        Set(value As Integer)
            _ftpFilePathID = value
        End Set
    End Property

    Private _DpnSlno As String
    Public Property DpnSlno() As String
        Get
            Return _DpnSlno
        End Get
        Set(value As String)
            _DpnSlno = value
        End Set
    End Property

    Private _DsSlno As String
    Public Property DsSlno() As String
        Get
            Return _DsSlno
        End Get
        Set(value As String)
            _DsSlno = value
        End Set
    End Property

    Private _DpcFilename As String
    Public Property DpcFilename() As String
        Get
            Return _DpcFilename
        End Get
        Set(value As String)
            _DpcFilename = value
        End Set
    End Property

    ''' <summary>
    ''' ipddate and IPD_disc are separate Date fields. Both read as Date.MinValue until set, and
    ''' nothing orders one against the other.
    ''' </summary>
    Private _ipddate As Date
    Public Property ipddate() As Date
        Get
            Return _ipddate
        End Get
        Set(value As Date)
            _ipddate = value
        End Set
    End Property

    ''' <summary>
    ''' DayAge, MonthAge and YearAge are stored independently, and nothing derives one from another
    ''' or from a date. A caller that sets YearAge to 2 must also set MonthAge and DayAge, for
    ''' example to 0 and 0, if it relies on them.
    ''' </summary>
    Private _DayAge As Integer
    Public Property DayAge() As Integer
        Get
            Return _DayAge
        End Get
        Set(value As Integer)
            _DayAge = value
        End Set
    End Property

    Private _MonthAge As Integer
    Public Property MonthAge() As Integer
        Get
            Return _MonthAge
        End Get
        Set(value As Integer)
            _MonthAge = value
        End Set
    End Property

    Private _YearAge As Integer
    Public Property YearAge() As Integer
        Get
            Return _YearAge
        End Get
        Set(value As Integer)
            _YearAge = value
        End Set
    End Property

    Private _IPD_disc As Date
    Public Property IPD_disc() As Date
        Get
            Return _IPD_disc
        End Get
        Set(value As Date)
            _IPD_disc = value
        End Set
    End Property

    ''' <summary>
    ''' CvSlno and TrSlno start as "" rather than Nothing, so reading .Length on a fresh instance
    ''' returns 0. The same read on DpnSlno or DsSlno would throw a NullReferenceException.
    ''' </summary>
    Private _CvSlno As String = ""
    Public Property CvSlno() As String
        Get
            Return _CvSlno
        End Get
        Set(value As String)
            _CvSlno = value
        End Set
    End Property

    Private _TrSlno As String = ""
    Public Property TrSlno() As String
        Get
            Return _TrSlno
        End Get
        Set(value As String)
            _TrSlno = value
        End Set
    End Property
End Class
