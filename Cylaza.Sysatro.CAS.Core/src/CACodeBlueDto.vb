' Holds one call record as public fields, plus a list of CACodeBlueDetDto detail rows, each
' carrying its own order number, attendance data and edit, remove and save flags. The constructor
' creates an empty list, so CodeBluedt can be looped over and added to straight away. Nothing here
' sorts the list by CBN_ORDER or links a detail's CBC_SLNO to the header's.
Option Strict Off
Imports System
'<summary>
' CACodeBlueDto DTO
'</summary>
Public Class CACodeBlueDto
Inherits DTO

#Region "CACodeBlueDto Variable Declarations"
''' <summary>
''' These are public fields, not properties, so anything that lists only properties will not see
''' them. Their strings start as Nothing, not "", and their dates start at DateTime.MinValue.
''' </summary>
Public CBC_SLNO As String
Public PT_NO As String
Public VSC_SLNO As String
Public DO_CODE As String
Public CBD_CALLEDDATE As DateTime
Public CBC_CALLEDPERSON As String
Public CBC_CALLEDREASON As String
Public CBD_EDITDATE As DateTime
Public US_CODE As String
Public MH_CODE As String
Private _CodeBluedt As List(Of CACodeBlueDetDto)
Private _IsEdited As Boolean
Private _IsRemoved As Boolean
Private _IsSaved As Boolean
Private _CBC_CANCEL As String
#End Region

#Region "CACodeBlueDto Public Properties"
''' <summary>
''' The setter replaces the list reference itself, so assigning Nothing undoes the empty list the
''' constructor made.
''' </summary>
Public Property CodeBluedt() As List(Of CACodeBlueDetDto)
Get
	Return _CodeBluedt
End Get
Set(ByVal Value As List(Of CACodeBlueDetDto))
		_CodeBluedt = Value
End Set
End Property

Public Property IsEdited() As Boolean
Get
	Return _IsEdited
End Get
Set(ByVal Value As Boolean)
		_IsEdited = Value
End Set
End Property

Public Property IsRemoved() As Boolean
Get
	Return _IsRemoved
End Get
Set(ByVal Value As Boolean)
		_IsRemoved = Value
End Set
End Property

Public Property IsSaved() As Boolean
Get
	Return _IsSaved
End Get
Set(ByVal Value As Boolean)
		_IsSaved = Value
End Set
End Property

Public Property CBC_CANCEL() As String
Get
	Return _CBC_CANCEL
End Get
Set(ByVal Value As String)
		_CBC_CANCEL = Value
End Set
End Property

#End Region

#Region "CACodeBlueDto Constructors"

Public Sub New()
_CodeBluedt = New List(Of CACodeBlueDetDto)()
End Sub

#End Region

End Class  'End of Class

''' <summary>
''' Unlike CACodeBlueDto, this class does not inherit DTO and has no constructor. Its three flags
''' start False and are independent, so IsRemoved and IsSaved can both be True at once.
''' </summary>
Public Class CACodeBlueDetDto


#Region "CACodeBlueDetDto Variable Declarations"
Public CBC_SLNO As String
Public CBN_ORDER As Decimal
Public DP_CODE As String
Public CBC_ATTENDTYPE As String
Public CBC_ATTENDDOCODE As String
Public CBC_ATTENDNRSLNO As String
Public CBD_ATTENDTIME As DateTime
Public CBC_ATTENDPERSON As String
Private _IsEdited As Boolean
Private _IsRemoved As Boolean
Private _IsSaved As Boolean
Private _CBC_CANCEL As String
Private _CBC_CANCELUSCODE As String
#End Region

#Region "CACodeBlueDetDto Public Properties"
Public Property IsEdited() As Boolean
Get
	Return _IsEdited
End Get
Set(ByVal Value As Boolean)
		_IsEdited = Value
End Set
End Property

Public Property IsRemoved() As Boolean
Get
	Return _IsRemoved
End Get
Set(ByVal Value As Boolean)
		_IsRemoved = Value
End Set
End Property

Public Property IsSaved() As Boolean
Get
	Return _IsSaved
End Get
Set(ByVal Value As Boolean)
		_IsSaved = Value
End Set
End Property

Public Property CBC_CANCEL() As String
Get
	Return _CBC_CANCEL
End Get
Set(ByVal Value As String)
		_CBC_CANCEL = Value
End Set
End Property

Public Property CBC_CANCELUSCODE() As String
Get
	Return _CBC_CANCELUSCODE
End Get
Set(ByVal Value As String)
		_CBC_CANCELUSCODE = Value
End Set
End Property

#End Region

End Class  'End of Class
