''' <summary>
''' Holds a flat set of bill fields as plain auto-properties on top of DTO; with no initializers,
''' its strings start as Nothing and both Date members start at Date.MinValue until assigned.
''' </summary>
Public Class BillPettyCashDto : Inherits DTO
    Public Property Ou_Code As String
    Public Property Cn_Code As String
    Public Property Pc_No As String
    Public Property Pcd_Date As Date
    Public Property Pcc_Slno As String
    Public Property Pcc_Type As String
    Public Property Pcc_Desc As String
    Public Property Pcn_Amount As Decimal
    Public Property Pcc_Cancel As String
    Public Property Us_Code As String
    Public Property Pcc_Mhcode As String
    Public Property Pcd_Datetime As Date
End Class
