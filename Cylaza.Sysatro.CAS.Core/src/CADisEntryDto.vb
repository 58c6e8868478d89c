' Carries one entry record as private fields behind pass-through properties that store and return
' values with no validation and no derived members. String members start as empty strings, the two
' Integer members at 0 and the DateTime members at DateTime.MinValue until assigned. Members can
' be set in any order.
Option Strict Off
Imports System
'<summary>
' CADisEntryDto DTO
'</summary>
Public Class CADisEntryDto
Inherits DTO

#Region "CADisEntryDto Variable Declarations"
''' <summary>
''' 0 is both the starting value and a value a caller could assign, so an unset key cannot be told
''' apart from a key of 0.
''' </summary>
Private _OPN_KEY As Integer
Private _PT_NO As String = ""
Private _VSC_SLNO As String = ""
Private _Do_Code As String = ""
''' <summary>
''' The four DateTime fields are independent, and nothing here checks that VSD_DATE, ENT_DATE,
''' EDT_DATE and ODC_DISDATE fall in any order.
''' </summary>
Private _VSD_DATE As DateTime
Private _US_CODE As String = ""
Private _ENT_DATE As DateTime
Private _EDT_DATE As DateTime
Private _ODC_DOCODE As String = ""
Private _ODC_DISDATE As DateTime
Private _ODC_DISTYPE As String = ""
''' <summary>
''' This field is Integer, while bdCode in CAAdmissionReqDto is String. Moving a value between them
''' needs a conversion, which Option Strict Off performs implicitly and which throws if the text is
''' not numeric.
''' </summary>
Private _VSC_BDCODE As Integer
Private _VSC_ROOMCODE As String = ""
Private _ODC_MHCODE As String = ""
Private _ODC_REMARKS As String = ""
#End Region

#Region "CADisEntryDto Public Properties"

Public Property OPN_KEY() As Integer
Get
	Return _OPN_KEY
End Get
Set(ByVal Value As Integer)
		_OPN_KEY = Value
End Set
End Property

Public Property PT_NO() As String
Get
	Return _PT_NO
End Get
Set(ByVal Value As String)
		_PT_NO = Value
End Set
End Property

Public Property VSC_SLNO() As String
Get
	Return _VSC_SLNO
End Get
Set(ByVal Value As String)
		_VSC_SLNO = Value
End Set
End Property

Public Property Do_Code() As String
Get
	Return _Do_Code
End Get
Set(ByVal Value As String)
		_Do_Code = Value
End Set
End Property

Public Property VSD_DATE() As DateTime
Get
	Return _VSD_DATE
End Get
Set(ByVal Value As DateTime)
		_VSD_DATE = Value
End Set
End Property

Public Property US_CODE() As String
Get
	Return _US_CODE
End Get
Set(ByVal Value As String)
		_US_CODE = Value
End Set
End Property

Public Property ENT_DATE() As DateTime
Get
	Return _ENT_DATE
End Get
Set(ByVal Value As DateTime)
		_ENT_DATE = Value
End Set
End Property

Public Property EDT_DATE() As DateTime
Get
	Return _EDT_DATE
End Get
Set(ByVal Value As DateTime)
		_EDT_DATE = Value
End Set
End Property

Public Property ODC_DOCODE() As String
Get
	Return _ODC_DOCODE
End Get
Set(ByVal Value As String)
		_ODC_DOCODE = Value
End Set
End Property

Public Property ODC_DISDATE() As DateTime
Get
	Return _ODC_DISDATE
End Get
Set(ByVal Value As DateTime)
		_ODC_DISDATE = Value
End Set
End Property

Public Property ODC_DISTYPE() As String
Get
	Return _ODC_DISTYPE
End Get
Set(ByVal Value As String)
		_ODC_DISTYPE = Value
End Set
End Property

Public Property VSC_BDCODE() As Integer
Get
	Return _VSC_BDCODE
End Get
Set(ByVal Value As Integer)
		_VSC_BDCODE = Value
End Set
End Property

Public Property VSC_ROOMCODE() As String
Get
	Return _VSC_ROOMCODE
End Get
Set(ByVal Value As String)
		_VSC_ROOMCODE = Value
End Set
End Property

Public Property ODC_MHCODE() As String
Get
	Return _ODC_MHCODE
End Get
Set(ByVal Value As String)
		_ODC_MHCODE = Value
End Set
End Property

Public Property ODC_REMARKS() As String
Get
	Return _ODC_REMARKS
End Get
Set(ByVal Value As String)
		_ODC_REMARKS = Value
End Set
End Property

#End Region

End Class  'End of Class
