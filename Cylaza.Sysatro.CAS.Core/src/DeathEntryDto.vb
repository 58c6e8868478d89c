
''' <summary>
''' Extends DTO with the flat fields of one death entry: string codes and text fields, four DateTime
''' values, and a list of ICDSDto items. Nothing here checks that the fields agree with each other.
''' </summary>
Public Class DeathEntryDto
    Inherits DTO
    ''' <summary>
    ''' Like every string property here, starts as an empty string rather than Nothing, so string
    ''' methods work on a new instance.
    ''' </summary>
    Public Property DR_SLNO As String = ""

    Public Property DR_NO As String = ""
    ''' <summary>
    ''' The DateTime properties have no initializer, so each holds DateTime.MinValue until set.
    ''' </summary>
    Public Property DRD_DATE As DateTime
    Public Property PT_NO As String = ""
    Public Property SA_CODE As String = ""
    Public Property PTC_PTNAME As String = ""
    Public Property PTC_LOADD1 As String = ""
    Public Property PTC_LOADD2 As String = ""
    Public Property PTC_LOADD3 As String = ""
    Public Property PTC_LOADD4 As String = ""
    Public Property DRC_SEX As String = ""
    Public Property PTN_YEARAGE As String = ""
    Public Property PTN_MONTHAGE As String = ""
    Public Property PTN_DAYAGE As String = ""
    Public Property RE_CODE As String = ""
    Public Property DRC_RELATIVE As String = ""
    Public Property DRD_ADMN As DateTime
    Public Property DRD_DEATH As DateTime
    Public Property BD_CODE As String = ""
    Public Property DRC_ADDOCODE As String = ""
    Public Property DRC_DECDOCODE As String = ""
    Public Property DRC_TYPE As String = ""
    Public Property IPOP As String = ""
    Public Property US_CODE As String = ""
    Public Property DRC_MHCODE As String = ""
    Public Property DRC_REGNO As String = ""
    Public Property IP_No As String = ""
    Public Property DRD_REPORTDT As DateTime
    Public Property DRC_BRAUGHTDEAD As String = ""
    Public Property DRC_MLC As String = ""
    Public Property vsc_slno As String = ""
    ''' <summary>
    ''' Each instance gets its own empty list, so callers can Add without assigning it first. The
    ''' setter can still replace it, even with Nothing.
    ''' </summary>
    Public Property IC_code As List(Of ICDSDto) = New List(Of ICDSDto)

End Class
