''' <summary>
''' Holds the fields for adding a new medicine as plain properties with no logic.
''' </summary>
Public Class AddNewMedicineDTO
    Public Property NrdDate() As Date
    Public Property NrcDesc() As String
    Public Property NrcRemark() As String
    Public Property NrcDoCode() As String
    Public Property NrcGenericDesc() As String
    Public Property NrcManufacturer() As String
    Public Property NrcSupplier() As String
    Public Property NrcMfCode() As String
    Public Property NrcSuCode() As String
    Public Property NrcCmCode() As String
    ''' <summary>
    ''' The quantity is held as a String, so any numeric parsing or checking is left to the code
    ''' that reads it.
    ''' </summary>
    Public Property NrnQty() As String
    Public Property NrcPharmacologyDetl() As String
End Class
