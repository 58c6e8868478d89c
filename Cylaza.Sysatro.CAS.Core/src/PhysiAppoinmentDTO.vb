''' <summary>
''' Holds one block record with a number, two codes, a date, from and to times, remarks, a user and
''' a cancel flag. The constructor empties the strings and sets the cancel flag to "N".
''' </summary>
Public Class PhysiAppoinmentDTO
    Public Sub New()
        EQ_Code = ""
        EQ_TypeCode = ""
        EQBLK_Remarks = ""
        EQBLK_Cancel = "N"
        EQBLK_User = ""

    End Sub

    Public Property EQBLK_No() As Integer
    Public Property EQ_Code() As String
    Public Property EQ_TypeCode() As String
    Public Property EQBLK_Date() As Date
    Public Property EQBLK_FrmTime() As Date
    Public Property EQBLK_ToTime() As Date
    Public Property EQBLK_Remarks() As String
    Public Property EQBLK_Cancel() As Char
    Public Property EQBLK_User() As String
End Class
