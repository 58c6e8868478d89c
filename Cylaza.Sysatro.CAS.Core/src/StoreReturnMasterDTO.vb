''' <summary>
''' Header of one store return (STORERETMAST) with its lines (STORERETDETL) in StoreRetDetl.
''' UserCode and MultiHospitalCode come from DTO. StoreRetDetl is not created here and stays
''' Nothing until assigned.
''' </summary>
Public Class StoreReturnMasterDTO
    Inherits DTO
    Public Property OuCode As String = ""
    Public Property OucType As String = ""
    Public Property StCode As String = ""
    Public Property RetBy As String = ""
    Public Property RecBy As String = ""
    Public Property DoCode As String = ""
    Public Property Amount As Decimal = 0
    Public Property SmcSlno As String = ""
    Public Property SmNo As String = ""
    Public Property SmcFinYr As String = ""
    Public Property SmcMark As String = ""
    Public Property SmcType As String = ""
    Public Property sEntryRemarks As String = ""
    Public Property StoreRetDetl As List(Of StoreReturnDetMEDDTO)
End Class
