' DTO subclass that uses public fields, not properties, for one record spanning solution details,
' times, actions taken and pharmacy follow-up.
Imports Cylaza.Sysatro.CAS.Infrastructure

Public Class IvParticulateDto : Inherits DTO

    Public IPn_SLNO As String
    Public PT_NO As String
    Public DO_CODE As String
    Public IP_NO As String
    Public BD_CODE As String
    ''' <summary>
    ''' The date fields have no initializer, so they hold DateTime's default value until they are
    ''' set.
    ''' </summary>
    Public IPD_DATE As DateTime
    Public US_CODE As String
    Public IPD_EDDATE As DateTime
    Public IPC_SOLUTION As String = ""
    Public IPC_BATCHNO As String = ""
    Public IPC_COMPANY As String = ""
    ''' <summary>
    ''' Flag fields such as this one, IPC_STATUS and the IPC_ACTION fields default to "N", while
    ''' text fields default to empty.
    ''' </summary>
    Public IPC_MEDICINEADDED As String = "N"
    Public IT_CODE As String = ""
    Public IPD_STARTTIME As DateTime
    Public IPD_PARTICLENOTICED As DateTime
    Public IPC_STARTEDPERSON As String = ""
    Public IPC_NOTICEDPERSON As String = ""
    Public IPC_ACTIONDISCONTINUE As String = "N"
    Public IPC_ACTIONSEAL As String = "N"
    Public IPC_ACTIONSENDNS As String = "N"
    Public IPC_ACTIONINFORM As String = "N"
    Public IPC_RECEIVEPERSON As String = ""
    Public IPD_RECEIPTDATE As DateTime
    Public IPC_PHARMACYACTION As String = ""
    Public IPC_SUPERVISORINFORM As String = ""
    Public IPC_FINALREPORT As String = ""
    Public IPC_NSINFORM As String = ""
    Public IPC_STATUS As String = "N"
    Public IPC_PHARMACYUSCODE As String = ""


End Class
