' Holds procedure-schedule data as plain properties. ProcedureScheduleDto carries the header
' fields and a ProcItem list of ProcedureScheduleItem rows, and both types keep a list of DateTime
' values. Strings start empty and lists start as new empty lists, so readers need no Nothing
' checks unless a caller assigns Nothing.
Imports System.Collections.Generic

Public Class ProcedureScheduleDto
    Inherits DTO

    Public Property IP_NO() As String = ""
    Public Property PatientNo() As String = ""
    Public Property PNC_SLNO() As String = ""
    Public Property PD_CODE() As String = ""
    Public Property FM_CODE() As String = ""
    Public Property PNN_DAYS() As String = ""
    Public Property PNN_GIVEDAYS() As String = ""
    Public Property PND_PROCESS() As String = ""
    Public Property PNC_COMPLETED() As String = ""
    Public Property FreqTime() As List(Of DateTime) = New List(Of DateTime)
    ''' <summary>
    ''' Date properties with no initializer hold DateTime.MinValue until set, so an unset date is
    ''' not Nothing.
    ''' </summary>
    Public Property PND_DATE() As Date
    Public Property DO_CODE() As String = ""
    Public Property US_CODE() As String = ""
    Public Property OU_CODE() As String = ""
    Public Property LBOU_CODE() As String = ""
    Public Property PND_EDITDATE() As Date
    Public Property MH_CODE() As String = ""
    Public Property ScheduleDate() As DateTime

    Public Property TotalToGive() As Double = 0
    Public Property PR_SLNO() As String = ""
    Public Property ItemSlno() As Integer = 0
    ''' <summary>
    ''' Each item repeats IP_NO, PNC_SLNO, FM_CODE and US_CODE from this class, and nothing here
    ''' keeps the two copies in step.
    ''' </summary>
    Public Property ProcItem() As List(Of ProcedureScheduleItem) = New List(Of ProcedureScheduleItem)
End Class

Public Class ProcedureScheduleItem
    Public Property IP_NO() As String = ""
    Public Property PNC_SLNO() As String = ""
    Public Property FM_CODE() As String = ""
    Public Property FMN_TIME() As List(Of DateTime) = New List(Of DateTime)
    Public Property PNC_CHAR() As String = ""
    Public Property US_CODE() As String = ""
    Public Property PND_EDITDATE() As Date
End Class
