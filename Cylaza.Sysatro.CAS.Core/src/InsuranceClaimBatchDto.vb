' Describes one insurance claim batch: its number, covered date range, payer codes, and the
' dispatch and acknowledgement steps, each recorded as a date, a user and remarks. It is a plain
' property bag with no validation, so nothing here enforces that FromDate does not come after
' ToDate.
Imports System

Public NotInheritable Class InsuranceClaimBatchDto
    Public Property BatchNo() As Int64
    Public Property FromDate() As DateTime
    Public Property ToDate() As DateTime
    Public Property TPACode() As String
    Public Property CositementNo() As String
    Public Property InsuranceCode() As String
    Public Property CustomerCode() As String
    Public Property CoverProdate() As DateTime
    Public Property CoverProUser() As String
    Public Property DespStatus() As String
    Public Property SendDate() As DateTime
    Public Property SendUser() As String
    Public Property CourierName() As String
    Public Property SendMode() As String
    Public Property SendRemarks() As String
    Public Property AckRemarks() As String
    Public Property AckUserCode() As String
    Public Property AckDate() As DateTime
    Public Property Ins_slno() As DateTime
    Public Property Filename() As String

End Class
