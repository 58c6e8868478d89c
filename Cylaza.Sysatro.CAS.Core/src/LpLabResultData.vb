''' <summary>
''' Property bag for one procedure row of a bill. The bill, patient and procedure names and BMC_CNT
''' have no initializer, the completion and print flags start at "N", and the remaining code fields
''' start empty.
''' </summary>
Public Class LpLabResultData
    Public Property Billno As String
    Public Property BillDate As Date

    Public Property PtNo As String
    Public Property PtName As String
    Public Property ProcedureName As String
    Public Property ProcedureComplete As String = "N"
    Public Property ProcedurePrinted As String = "N"
    Public Property BMC_SLNO As String = ""
    Public Property RH_CODE As String = ""
    Public Property BMC_CNT As String
    Public Property PD_CODE As String = ""
    Public Property PDC_REPTYPE As String = ""
    Public Property PG_CODE As String = ""
    Public Property pdsubcode As String = ""
    Public Property CHEKUSCODE As String = ""
    Public Property SCAN_NO As String = ""
    Public Property RES_TYPE As String = ""
    Public Property SMC_SLNO As String = ""
End Class
