' Holds one claim save request as plain data: Double amounts, identifying strings and a
' RequestedComponents list of EclaimSaveDETAILSDto rows. The amounts come in paired original and
' actual forms, but nothing here computes or reconciles them.
Imports System.Collections.Generic

Public Class EClaimSaveDto
    Public Property Credit() As Double
    Public Property OrgCreditval() As Double
    Public Property ActCreditval() As Double
    Public Property OrgNet() As Double
    Public Property Gross() As Double
    Public Property ptPay() As Double
    Public Property Orgptpay() As Double
    Public Property ActPtpay() As Double
    Public Property smodule() As String
    Public Property Slno() As String
    Public Property UserID() As String
    Public Property PolicyNo() As String
    Public Property InsSlno() As String
    Public Property CardNo() As String
    Public Property ApprvNo() As String
    Public Property ClaimNo() As String
    Public Property VscSlno() As String
    Public Property Ptno() As String
    Public Property MHcode() As String

    ''' <summary>
    ''' This list has no initializer, so it stays Nothing until a caller assigns one, and readers
    ''' must allow for that.
    ''' </summary>
    Public Property RequestedComponents() As List(Of EclaimSaveDETAILSDto)
End Class
