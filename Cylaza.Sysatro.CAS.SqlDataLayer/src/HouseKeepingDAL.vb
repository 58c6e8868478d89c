' Declares OLE DB connection, command and table fields beside a helper that expands a three-letter
' weekday code into its full name.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb

Partial Public Class HouseKeepingDAL
    Private _OleDbCommand As OleDbCommand
    Private _OleConn As OleDbConnection
    Private sSql As String = ""
    Private _dt As System.Data.DataTable

#Region "Private Methods"

    Protected Function WeakOffConverter(ByVal _Filter As String) As String

        Dim sWeakoff As String = ""

        ' After trimming, matching is exact and case-sensitive, so " MON " gives MONDAY, while
        ' "mon" or an unknown code returns an empty string.
        Select Case _Filter.Trim()

            Case "SUN" : sWeakoff = "SUNDAY"
            Case "MON" : sWeakoff = "MONDAY"
            Case "TUE" : sWeakoff = "TUESDAY"
            Case "WED" : sWeakoff = "WEDNESDAY"
            Case "THU" : sWeakoff = "THURSDAY"
            Case "FRI" : sWeakoff = "FRIDAY"
            Case "SAT" : sWeakoff = "SATURDAY"
            Case "NON" : sWeakoff = "No Week Off"
        End Select

        Return sWeakoff

    End Function

#End Region

End Class
