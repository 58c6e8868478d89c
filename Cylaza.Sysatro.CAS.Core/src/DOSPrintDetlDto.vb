' Carries one print-detail record as settable properties with no behavior; each string property
' starts as an empty string rather than Nothing.
Imports System
Public NotInheritable Class DOSPrintDetlDto
    Inherits DTO
    Public Property DPC_PRINTCODE As String = ""
    Public Property DPC_PTNO As String = ""
    Public Property DPC_PTNAME As String = ""
    Public Property DPC_GENDER As String = ""
    ''' <summary>
    ''' Gender and DPC_GENDER are separate values, and nothing here keeps them in step.
    ''' </summary>
    Public Property Gender As String = ""
    Public Property DPC_AGE As String = ""
    Public Property DPC_SMCSLNO As String = ""
    Public Property DPD_GENDATETIME As Date
    Public Property DPN_BMCSLNO As String = ""
    Public Property PD_CODE As String = ""
    Public Property TSC_PDCODESUB As String = ""

End Class
