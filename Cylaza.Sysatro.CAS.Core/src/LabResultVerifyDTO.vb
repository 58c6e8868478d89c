''' <summary>
''' Carries one lab result verification request: sample, patient and bill codes, one-character flags
''' that start as "N" (Enterd, DblVeri) or "Y" (Checked), and a list of LabResultVerifyDTOList
''' entries. Every String property starts empty and itemlist starts as an empty list, so neither
''' needs a Nothing check on a new instance.
''' </summary>
Public Class LabResultVerifyDTO
    Inherits DTO
    Public Property LtCode As String = ""
    Public Property Enterd As Char = "N"
    Public Property Checked As Char = "Y"
    Public Property ResultHide As String = "N"
    Public Property BmcSlno As String = ""
    Public Property BmcCnt As String = ""
    Public Property BmNo As String = ""
    Public Property BmDate As Date
    Public Property TSD_DATE As Date
    Public Property PdCode As String = ""
    Public Property PdCodeSub As String = ""
    Public Property PtNo As String = ""
    Public Property ResultType As Char = ""
    Public Property ProDescription As String = ""
    Public Property DblVeri As Char = "N"
    Public Property CancelReason As String = ""
    Public Property SmcSlno As String = ""
    Public Property pdcodes As String = ""
    Public Property PdCodeSubs As String = ""
    Public Property SampCollRequired As String = "N"
    Public Property itemlist As New List(Of LabResultVerifyDTOList)
End Class
