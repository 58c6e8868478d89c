''' <summary>
''' Holds one entry of a GTT result list and adds its own fields to those inherited from DTO. Its
''' String fields start as Nothing and GTOrder starts at 0.
''' </summary>
Public Class GTTResultEntryDto
    Inherits DTO
    Public Property GTSlno As String
    Public Property OutletCode As String
    Public Property BillSlno As String
    Public Property GTTime As DateTime
    Public Property GTFast As String
    Public Property GTUnit As String
    Public Property GTNormal As String
    Public Property GTUrine As String
    Public Property GTUrineunit As String
    Public Property GTDone As String
    Public Property GTDesc As String
    Public Property GTPdCode As String
    Public Property GTOrder As Integer
    Public Property BmcCnt As String
    Public Property Checked As String
    Public Property ResultHide As String
    ''' <summary>
    ''' Both state flags start as False on a new entry.
    ''' </summary>
    Public Property Saved As Boolean
    Public Property Removed As Boolean
End Class
