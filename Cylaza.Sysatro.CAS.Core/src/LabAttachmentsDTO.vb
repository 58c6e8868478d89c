''' <summary>
''' Groups the values that describe one attached file, inheriting from DTO and sealed against
''' subclassing. Only ftpFilePathID is a property; the rest are public fields that start as Nothing
''' or 0, except AllProcedureBill, which starts as "N".
''' </summary>
Public NotInheritable Class LabAttachmentsDTO
    Inherits DTO
    Public PFID As String
    Public BmcSlno As String
    Public BmcCnt As String
    Public MainPdCode As String
    Public SubPdCode As String
    Public PhySlno As String
    Public PtNo As String
    Public FileName As String
    Public FileSize As Double
    Public FileType As String
    Public FTPFileName As String
    Public PhyDescription As String
    Private _ftpFilePathID As Integer
    Public Property ftpFilePathID() As Integer
        Get
            Return _ftpFilePathID
        End Get
        Set(ByVal value As Integer)
            _ftpFilePathID = value
        End Set
    End Property
    Public AllProcedureBill As String = "N"
End Class
