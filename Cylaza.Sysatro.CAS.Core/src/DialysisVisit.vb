''' <summary>
''' Holds one visit's identifiers, dates and a set of status flags as plain properties, with no base
''' class and no logic. Most flags start as "N" (DialVisitStatus, DialInvestigation, Confirm, Plan,
''' DialFlowchart, PostAssessment, PatientStatus), IsPendStatus starts as "F", and IsSmsEnabled is a
''' Char starting as "N"c, so a new object already reads as definite values rather than Nothing.
''' Setters accept any string or character, so nothing here keeps a flag to those letters.
''' </summary>
Public Class DialysisVisit
    Private _PatientNo As String
    Private _DvSlno As String
    Private _DialVisitNo As String
    Private _DialVisitDate As DateTime
    Private _DSCode As String
    ''' <summary>
    ''' Defaults to "N"; any other text passed to the setter is stored as is, so callers comparing
    ''' it should not assume only the letters seen in the defaults.
    ''' </summary>
    Private _DialVisitStatus As String = "N"
    ''' <summary>
    ''' Starts as "F", not "N" like the other flags, so code that treats "N" as the untouched state
    ''' must not apply that to IsPendStatus.
    ''' </summary>
    Private _IsPendStatus As String = "F"
    ''' <summary>
    ''' DialPrescSLNO is an Integer defaulting to 0 while DvSlno is a String; the two serials use
    ''' different types and this class does not relate them.
    ''' </summary>
    Private _DialPrescSLNO As Integer
    Private _FinYear As String
    Private _DialInvestigation As String = "N"
    Private _Confirm As String = "N"
    Private _Plan As String = "N"
    Private _DialFlowchart As String = "N"
    Private _PostAssessment As String = "N"
    ''' <summary>
    ''' Unset dates read as DateTime.MinValue, since DateTime cannot be Nothing; the same holds for
    ''' DialVisitDate.
    ''' </summary>
    Private _NextSchDate As DateTime
    Private _PatientStatus As String = "N"
    ''' <summary>
    ''' UserCode, FinYear and ScheduleReamrks have no initializer and stay Nothing until set.
    ''' </summary>
    Private _UserCode As String
    Private _ScheduleReamrks As String
    ''' <summary>
    ''' The only flag typed as Char rather than String, so it holds exactly one character and is
    ''' compared as a Char, for example with "N"c.
    ''' </summary>
    Private _IsSmsEnabled As Char = "N"c

    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property
    Public Property DvSlno() As String
        Get
            Return _DvSlno
        End Get
        Set(ByVal value As String)
            _DvSlno = value
        End Set
    End Property
    Public Property DialVisitNo() As String
        Get
            Return _DialVisitNo
        End Get
        Set(ByVal value As String)
            _DialVisitNo = value
        End Set
    End Property
    Public Property DialVisitDate() As DateTime
        Get
            Return _DialVisitDate
        End Get
        Set(ByVal value As DateTime)
            _DialVisitDate = value
        End Set
    End Property
    Public Property DSCode() As String
        Get
            Return _DSCode
        End Get
        Set(ByVal value As String)
            _DSCode = value
        End Set
    End Property
    Public Property DialVisitStatus() As String
        Get
            Return _DialVisitStatus
        End Get
        Set(ByVal value As String)
            _DialVisitStatus = value
        End Set
    End Property

    Public Property IsPendStatus() As String
        Get
            Return _IsPendStatus
        End Get
        Set(ByVal value As String)
            _IsPendStatus = value
        End Set
    End Property
    Public Property DialPrescSLNO() As Integer
        Get
            Return _DialPrescSLNO
        End Get
        Set(ByVal value As Integer)
            _DialPrescSLNO = value
        End Set
    End Property
    Public Property FinYear() As String
        Get
            Return _FinYear
        End Get
        Set(ByVal value As String)
            _FinYear = value
        End Set
    End Property

    Public Property DialInvestigation() As String
        Get
            Return _DialInvestigation
        End Get
        Set(ByVal value As String)
            _DialInvestigation = value
        End Set
    End Property

    Public Property Confirm() As String
        Get
            Return _Confirm
        End Get
        Set(ByVal value As String)
            _Confirm = value
        End Set
    End Property

    Public Property Plan() As String
        Get
            Return _Plan
        End Get
        Set(ByVal value As String)
            _Plan = value
        End Set
    End Property
    Public Property DialFlowchart() As String
        Get
            Return _DialFlowchart
        End Get
        Set(ByVal value As String)
            _DialFlowchart = value
        End Set
    End Property
    Public Property PostAssessment() As String
        Get
            Return _PostAssessment
        End Get
        Set(ByVal value As String)
            _PostAssessment = value
        End Set
    End Property
    Public Property NextSchDate() As DateTime
        Get
            Return _NextSchDate
        End Get
        Set(ByVal value As DateTime)
            _NextSchDate = value
        End Set
    End Property

    Public Property PatientStatus() As String
        Get
            Return _PatientStatus
        End Get
        Set(ByVal value As String)
            _PatientStatus = value
        End Set
    End Property

    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property
    Public Property ScheduleReamrks() As String
        Get
            Return _ScheduleReamrks
        End Get
        Set(ByVal value As String)
            _ScheduleReamrks = value
        End Set
    End Property

    Public Property IsSmsEnabled() As Char
        Get
            Return _IsSmsEnabled
        End Get
        Set(ByVal value As Char)
            _IsSmsEnabled = value
        End Set
    End Property
End Class
