''' <summary>
''' Carries a patient's current details together with an Old-prefixed copy of the same fields, and
''' holds the mobile number and email as old and new pairs. A consumer can compare the two sets to
''' see what changed, but the class itself only stores the values.
''' </summary>
Public Class PatientBillingInfoChange
    Inherits DTO
    Public Sub New()
    End Sub

    ''' <summary>
    ''' String properties default to empty text, so comparing the old and new strings on a fresh
    ''' instance never meets Nothing. DOB, dDateFrom and OldDOB have no initializer and start at
    ''' Date.MinValue.
    ''' </summary>
    Public Property PatientNo As String = ""
    Public Property Salutation As String = ""
    Public Property PatientName As String = ""
    Public Property Gender As String = ""
    Public Property DOB As Date
    Public Property YearAge As String = ""
    Public Property MonthAge As String = ""
    Public Property DayAge As String = ""
    Public Property Address1 As String = ""
    Public Property Address2 As String = ""
    Public Property Address3 As String = ""
    Public Property Address4 As String = ""
    Public Property Guradian As String = ""
    Public Property dDateFrom As Date
    Public Property OldSalutation As String = ""
    Public Property OldPatientName As String = ""
    Public Property OldGender As String = ""
    Public Property OldDOB As Date
    Public Property OldYearAge As String = ""
    Public Property OldMonthAge As String = ""
    Public Property OldDayAge As String = ""
    Public Property OldAddress1 As String = ""
    Public Property OldAddress2 As String = ""
    Public Property OldAddress3 As String = ""
    Public Property OldAddress4 As String = ""
    Public Property OldGuradian As String = ""
    Public Property cModule As String = ""
    Public Property OldMobileNo As String = ""
    Public Property NewMobileNo As String = ""
    Public Property OldEmail As String = ""
    Public Property NewEmail As String = ""


End Class
