''' <summary>
''' Holds a symptom protocol header, not derived from DTO, with its detail rows in Protocols. That
''' list starts empty rather than Nothing, and nothing here sets or checks each row's SPN_CODE
''' against the header's.
''' </summary>
Public Class SymptomProtocolDto
    Public Property SPN_CODE As Integer
    Public Property SPC_DESC As String = ""
    Public Property US_CODE As String = ""
    Public Property DP_CODE As String = ""
    Public Property SPD_EDTDATE As DateTime
    Public Property Protocols As List(Of SymptomProtocoldetailsClass) = New List(Of SymptomProtocoldetailsClass)
End Class

Public Class SymptomProtocoldetailsClass
    Public Property SDN_SLNO As Integer
    Public Property SPN_CODE As Integer
    Public Property SDC_DESC As String = ""
    Public Property US_CODE As String = ""
    Public Property DP_CODE As String = ""
    Public Property SDD_EDTDATE As DateTime
End Class
