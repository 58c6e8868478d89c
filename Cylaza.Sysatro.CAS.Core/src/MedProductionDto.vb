' Describes one production: the product's code, batch, expiry, pricing, outlet and year, with its
' MedIngredientsDto entries held in IngredientsList. That list is not created here and stays
' Nothing until a caller assigns one.
Imports System
Imports System.Collections.Generic

Public NotInheritable Class MedProductionDto
    Inherits DTO
#Region "Constructor"

    Public Sub New()

    End Sub

#End Region

#Region "Properties"

    Public Property ProductMedCode As String
    Public Property BatchNo As String
    Public Property ExpiryDate As Date
    Public Property MrpType As Char
    Public Property Mrp As Double
    Public Property OutletCode As String
    Public Property ProductRate As Double
    Public Property Quantity As Integer
    Public Property MedProMH_Code As String
    Public Property FinYear As Integer
    Public Property PatientNo As String
    Public Property IngredientsList As List(Of MedIngredientsDto)

#End Region
End Class
