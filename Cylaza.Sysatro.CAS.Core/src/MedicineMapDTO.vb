''' <summary>
''' Links an item to generic, medicine and procedure codes and names, stamped with an entry date.
''' </summary>
Public Class MedicineMapDto : Inherits DTO
    Public Property ItemCode As String
    Public Property GenericCode As String
    Public Property GenericName As String
    Public Property MedicineCode As String
    Public Property MedicineName As String
    Public Property ProcedureCode As String
    Public Property ProcedureName As String
    Public Property UsCode As String
    Public Property MhCode As String
    ''' <summary>
    ''' An unset EntDate reads as Date.MinValue.
    ''' </summary>
    Public Property EntDate As Date
End Class
