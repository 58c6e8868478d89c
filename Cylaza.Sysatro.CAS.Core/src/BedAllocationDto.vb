''' <summary>
''' Carries one patient bed allocation as plain auto-properties that inherit DTO and contain no
''' logic. String fields with no initializer start as Nothing, while those set to an empty string
''' start empty.
''' </summary>
Public Class BedAllocationDto
    Inherits DTO

    Public Property PtNo() As String
    Public Property IpNo() As String
    Public Property RoomType() As String
    Public Property NursingStation() As String
    Public Property BedNo() As String
    Public Property AllocationType() As String
    ''' <summary>
    ''' An unset OccupyDate is DateTime.MinValue, not null.
    ''' </summary>
    Public Property OccupyDate() As DateTime
    Public Property Slno() As String
    Public Property RNo() As String
    Public Property Pdc_slno() As String = ""
    Public Property pagefrom() As String = ""
    Public Property selectedSZ() As String
    Public Property SharedfromBedNo As String
    Public Property sharedtobedstatus() As String = ""
    Public Property sharedfrombedstatus() As String = ""
    Public Property IPC_FULLRENT_FIRSTOCCUPPT() As String
    Public Property CurrentSlno() As String

    Public Property RoomCategory() As String = ""
    Public Property INSMODULE() As String = ""
    Public Property UPDMODULE() As String = ""
    Public Property pkCode() As String

    Public Property newByStandRoomType() As String


End Class
