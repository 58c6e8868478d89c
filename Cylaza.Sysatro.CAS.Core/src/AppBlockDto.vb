''' <summary>
''' Carries one block on a doctor's appointment schedule. The auto-properties start as Nothing for
''' strings, zero for numbers and DateTime.MinValue for dates. AB_BlockCancel is a Char whose
''' default is the null character, not a space, so test it against the expected code rather than for
''' emptiness.
''' </summary>
Public NotInheritable Class AppBlockDto
    Inherits DTO

    ''' <summary>
    ''' Gets or sets the appointment block number 
    ''' </summary>
    Public Property APBLK_NO() As Long


    ''' <summary>
    ''' Gets or sets the local hospital code
    ''' </summary>
    ''' <value>
    ''' The AB_LocalHospitalCode.
    ''' </value>
    ''' <returns>
    ''' The AB_LocalHospitalCode.
    ''' </returns>

    Public Property AB_LocalHospitalCode() As String


    ''' <summary>
    ''' Gets or sets the block hospital code
    ''' </summary>
    ''' <value>
    ''' The AB_BlockHospitalCode.
    ''' </value>
    ''' <returns>
    ''' The AB_BlockHospitalCode.
    ''' </returns>

    Public Property AB_BlockHospitalCode() As String

    ''' <summary>
    ''' Gets or sets the doctorcode
    ''' </summary>
    ''' <value>
    ''' The DoctorCode.
    ''' </value>
    ''' <returns>
    ''' The DoctorCode.
    ''' </returns>

    Public Property AB_DoctorCode() As String


    ''' <summary>
    ''' Gets or sets the session code
    ''' </summary>
    ''' <value>
    ''' The SessionCode.
    ''' </value>
    ''' <returns>
    ''' The SessionCode.
    ''' </returns>

    Public Property AB_SessionCode() As String


    ''' <summary>
    ''' Gets or sets the date.
    ''' </summary>
    ''' <value>
    ''' The appointment date.
    ''' </value>
    ''' <returns>
    ''' The appointment date.
    ''' </returns>
    Public Property AB_AppDate() As Date


    ''' <summary>
    ''' Gets or sets start time.
    ''' </summary>
    ''' <value>
    ''' The appointment start time.
    ''' </value>
    ''' <returns>
    ''' The appointment start time.
    ''' </returns>
    Public Property AB_AppFrom() As Date

    ''' <summary>
    ''' Gets or sets stop time.
    ''' </summary>
    ''' <value>
    ''' The appointment stop time.
    ''' </value>
    ''' <returns>
    ''' The appointment stop time.
    ''' </returns>
    Public Property AB_AppTo() As Date


    ''' <summary>
    ''' Gets or sets the block remarks
    ''' </summary>
    ''' <value>
    ''' The appointment block remarks.
    ''' </value>
    ''' <returns>
    ''' The appointment block remarks.
    ''' </returns>
    Public Property AB_BlockRemarks() As String


    ''' <summary>
    ''' Gets or sets the block cancel
    ''' </summary>
    ''' <value>
    ''' The appointment block cancel.
    ''' </value>
    ''' <returns>
    ''' The appointment block cancel.
    ''' </returns>
    Public Property AB_BlockCancel() As Char


    ''' <summary>
    ''' Gets or sets the CreatedOn
    ''' </summary>
    ''' <value>
    ''' The appointment block CreatedOn.
    ''' </value>
    ''' <returns>
    ''' The appointment block CreatedOn.
    ''' </returns>


    Public Property CreatedOn() As Date


    ''' <summary>
    ''' Gets or sets the EditDate
    ''' </summary>
    ''' <value>
    ''' The appointment block EditDate.
    ''' </value>
    ''' <returns>
    ''' The appointment block EditDate.
    ''' </returns>

    Public Property EditDate() As Date

    ''' <summary>
    ''' Starts as "", unlike the auto-property strings of this class, which start as Nothing; a
    ''' check for Nothing will miss an unset schedule serial.
    ''' </summary>
    Private _AB_ScheduleSerial As String = ""

    Public Property AB_ScheduleSerial() As String
        Get
            Return _AB_ScheduleSerial
        End Get
        Set(ByVal value As String)
            _AB_ScheduleSerial = value
        End Set
    End Property

    ''' <summary>
    ''' Both token bounds start at 0, and nothing here keeps nFromToken at or below nToToken.
    ''' </summary>
    Public Property nFromToken() As Integer
    Public Property nToToken() As Integer

End Class
