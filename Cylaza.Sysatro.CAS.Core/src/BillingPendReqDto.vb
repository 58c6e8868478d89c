''' <summary>
''' Carries string values only, with no DTO base class unlike the other two types, and has no logic
''' of its own.
''' </summary>
Public Class BillingPendReqDto


    Public Sub New()

    End Sub

    Public Property Oucode As String
    Public Property priority As String
    ''' <summary>
    ''' Date values are held here as raw text, so their format is whatever the producer supplies and
    ''' nothing here parses or validates them.
    ''' </summary>
    Public Property prddate As String
    Public Property slno As String
    Public Property type As String
    Public Property ptno As String
    Public Property photo As String
    Public Property patientname As String
    Public Property docname As String
    Public Property oucdesc As String
    Public Property prdorderdate As String


End Class
