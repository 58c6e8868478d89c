' Wraps a list of InsDto rows under one object.
Option Strict On
Imports System
Imports System.Collections.Generic
Public NotInheritable Class InsuranceClosingDto
    Public Sub New()
        ' Starting with an empty list lets callers Add without a Nothing check, though the public
        ' setter can still replace it.
        InsClosing = New List(Of InsDto)()
    End Sub
    Public Property InsClosing() As List(Of InsDto)
End Class

Public NotInheritable Class InsDto
    Public Sub New()
        ' Four fields start as empty strings; Ins_Slno alone stays Nothing.
        PT_NO = ""
        US_CODE = ""
        MH_CODE = ""
        Ins_Valid_Upto = ""
    End Sub
    Public Property Ins_Slno() As String
    Public Property PT_NO() As String
    Public Property US_CODE() As String
    Public Property MH_CODE() As String
    Public Property Ins_Valid_Upto() As String
End Class
