' Holds one record's values as plain settable properties on a subclass of DTO, with no logic of
' its own, so callers fill and read them directly.
Imports System

Public Class OPPartlpayDetlDto
	Inherits DTO
	''' <summary>
	''' With no initializer, this DateTime holds DateTime.MinValue (midnight, 1 January of year 1)
	''' until set, so a check for a missing date must compare against that value rather than
	''' Nothing.
	''' </summary>
	Public Property BILLDATE As DateTime
	''' <summary>
	''' Each String property starts as an empty string, so a fresh instance reads without null
	''' checks unless a caller assigns Nothing.
	''' </summary>
	Public Property BILLNO As String = ""
	Public Property CN_CODE As String = ""
	Public Property IP_NO As String = ""
	Public Property MH_CODE As String = ""
	Public Property MODULES As String = ""
	Public Property MODULESLNO As String = ""
	Public Property OU_CODE As String = ""
	Public Property PTC_PTNAME As String = ""
	Public Property PT_NO As String = ""
	Public Property RCC_CANCEL As String = ""
	Public Property RCC_CANCELREMARK As String = ""
	Public Property RCC_CLAIMNO As String = ""
	Public Property RCC_CLAIMSTATUS As String = ""
	Public Property RCC_LOCALDB As String = ""
	Public Property RCC_LONO As String = ""
	Public Property RCC_OLDBILLNO As String = ""
	Public Property RCC_REMARKS As String = ""
	Public Property RCC_SLNO As String = ""
	Public Property RCC_TYPE As String = ""
	''' <summary>
	''' These three dates likewise stay at DateTime.MinValue when never assigned.
	''' </summary>
	Public Property RCD_DATE As DateTime
	Public Property RCD_EDITDATE As DateTime
	Public Property RCD_ENTEREDDATE As DateTime
	''' <summary>
	''' The RCN_, RDN_ and RSN_ values are Strings, so arithmetic needs parsing first, and an unset
	''' one is an empty string that numeric parsing rejects.
	''' </summary>
	Public Property RCN_AMOUNT As String = ""
	Public Property RCN_BALANCE As String = ""
	Public Property RCN_DISPUT As String = ""
	Public Property RCN_EXTAMT As String = ""
	Public Property RCN_PENDAMT As String = ""
	Public Property RCN_SL As String = ""
	Public Property RC_NO As String = ""
	Public Property RDN_DISCOUNT As String = ""
	Public Property RJC_CODE As String = ""
	Public Property RJC_REASON As String = ""
	Public Property RSN_EDCESSTAX As String = ""
	Public Property RSN_PHCESS As String = ""
	Public Property RSN_PHSALETAX As String = ""
	Public Property RSN_SERVICETAX As String = ""
	Public Property RSN_SHEDCESSTAX As String = ""
	Public Property RSN_TDS As String = ""
	Public Property RSN_TDSPER As String = ""
	Public Property US_CODE As String = ""
	Public Property US_CODEEDIT As String = ""
End Class
