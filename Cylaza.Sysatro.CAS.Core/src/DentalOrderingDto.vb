''' <summary>
''' Extends DTO with strings describing one dental order and its item; ToothSlno is the only field
''' that is not a string.
''' </summary>
Public Class DentalOrderingDto
  Inherits DTO
  Public Property Description As String
  Public Property Shortname As String
  Public Property Status As String
  Public Property RadType As String
  Public Property ToothSlno As Long
  Public Property ItemDesc As String
  Public Property ItemAlias As String
  Public Property ItemStatus As String
  ''' <summary>
  ''' ItemCoords and Coords stay raw strings, and this type never parses them.
  ''' </summary>
  Public Property ItemCoords As String
  Public Property User As String
  Public Property PECode As String
  Public Property PDCode As String
  Public Property Coords As String
  Public Property FileName As String
End Class
