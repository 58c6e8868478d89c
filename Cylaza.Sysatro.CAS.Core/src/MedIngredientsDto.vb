' Describes one ingredient entry of the kind MedProductionDto collects in its IngredientsList, and
' inherits from DTO. Its properties have no initializers, so Strings start as Nothing, Chars as
' ChrW(0) and numbers as zero.
Imports System

Public Class MedIngredientsDto
    Inherits DTO
#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"

    Public Property IngredientMedCode As String
    Public Property Quantity As Integer
    Public Property SupplierCode As String
    Public Property DocNo As String
    Public Property DocDate As Date
    Public Property DocType As Char
    Public Property ItscSlno As String
    Public Property BatchNo As String
    Public Property ExpiryDate As Date
    Public Property PurchaseType As Char
    Public Property Rate As Double
    Public Property Mrp As Double
    Public Property MrpType As Char
    Public Property Strip As Integer
    Public Property Pack As Integer
    Public Property TaxCode As String
    Public Property MedInc_MH_Code As String
    Public Property OriginalMrp As Double
    ''' <summary>
    ''' Txnsalper, Stockable and BatchReq are kept as Strings, even though Rate, Mrp and Qoh are
    ''' Doubles.
    ''' </summary>
    Public Property Txnsalper As String
    Public Property Stockable As String
    Public Property BatchReq As String
    Public Property Qoh As Double
    Public Property Returnable As Boolean
    Public Property Amount As Double
    Public Property Remarks As String

    ''' <summary>
    ''' IsEdited, IsRemoved and IsSaved all start False and are independent, so a single entry can
    ''' carry more than one of them at once.
    ''' </summary>
    Public Property IsEdited As Boolean
    Public Property IsRemoved As Boolean
    Public Property IsSaved As Boolean
#End Region
End Class
