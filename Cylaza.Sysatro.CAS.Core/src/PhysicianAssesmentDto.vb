''' <summary>
''' Holds one assessment record: a Long key, patient and doctor text codes, and a Double exam time.
''' It also has two Boolean test flags, each with an interpretation string, free-text fields, and a
''' list of detail records. It does not inherit DTO. The text fields other than the two codes
''' default to empty strings and the flags to False. The detail list starts as Nothing, so callers
''' must assign a list before adding to it.
''' </summary>
Public Class PhysicianAssesmentDto

    Private _OpnKey As Long
    Public Property OpnKey() As Long
        Get
            Return _OpnKey
        End Get
        Set(ByVal value As Long)
            _OpnKey = value
        End Set
    End Property

    Private _PatientNo As String
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Private _DocCode As String
    Public Property DocCode() As String
        Get
            Return _DocCode
        End Get
        Set(ByVal value As String)
            _DocCode = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as a Double with no unit or range enforced. Because it is floating point, a value
    ''' such as 0.1 may not compare equal after arithmetic.
    ''' </summary>
    Private _ExamTime As Double
    Public Property ExamTime() As Double
        Get
            Return _ExamTime
        End Get
        Set(ByVal value As Double)
            _ExamTime = value
        End Set
    End Property

    Private _OtherCADRisk As String = ""
    Public Property OtherCADRisk() As String
        Get
            Return _OtherCADRisk
        End Get
        Set(ByVal value As String)
            _OtherCADRisk = value
        End Set
    End Property

    ''' <summary>
    ''' ECG and ECGInterpret are not linked. The interpretation text is kept even when the flag is
    ''' False, and nothing clears it.
    ''' </summary>
    Private _ECG As Boolean = False
    Public Property ECG() As Boolean
        Get
            Return _ECG
        End Get
        Set(ByVal value As Boolean)
            _ECG = value
        End Set
    End Property

    Private _ECGInterpret As String = ""
    Public Property ECGInterpret() As String
        Get
            Return _ECGInterpret
        End Get
        Set(ByVal value As String)
            _ECGInterpret = value
        End Set
    End Property

    ''' <summary>
    ''' The same independent pairing as ECG: XRAY and XRayInterpret are stored separately.
    ''' </summary>
    Private _XRAY As Boolean = False
    Public Property XRAY() As Boolean
        Get
            Return _XRAY
        End Get
        Set(ByVal value As Boolean)
            _XRAY = value
        End Set
    End Property

    Private _XRayInterpret As String = ""
    Public Property XRayInterpret() As String
        Get
            Return _XRayInterpret
        End Get
        Set(ByVal value As String)
            _XRayInterpret = value
        End Set
    End Property

    Private _LabOther As String = ""
    Public Property LabOther() As String
        Get
            Return _LabOther
        End Get
        Set(ByVal value As String)
            _LabOther = value
        End Set
    End Property


    ''' <summary>
    ''' Declared as IList, so any implementation can be assigned, including an array or a read-only
    ''' list. Adding to one of those throws NotSupportedException at the caller.
    ''' </summary>
    Private _PhysicianAssesmentList As IList(Of PhysicianAssesmentDetlDto)
    Public Property PhysicianAssesmentList() As IList(Of PhysicianAssesmentDetlDto)
        Get
            Return _PhysicianAssesmentList
        End Get
        Set(ByVal value As IList(Of PhysicianAssesmentDetlDto))
            _PhysicianAssesmentList = value
        End Set
    End Property

End Class
