''' <summary>
''' Holds one record's fields as auto-implemented properties and has no methods. It follows the
''' layout of ArterialLineDto, with the same six identifier strings, Activity, ActivityDate and the
''' trailing InsertedDoCode, SlnoInsertion, DateRqd and UserMode fields, all with the same defaults.
''' </summary>
Public Class NasoOrogastricTubeDto
    Public Property PatNo As String
    Public Property IpNo As String
    Public Property DoCode As String
    Public Property BedCode As String
    Public Property ThCode As String
    Public Property UsCode As String
    Public Property Activity As String = ""
    ''' <summary>
    ''' Left unassigned, ActivityDate stays DateTime.MinValue because the type is non-nullable.
    ''' </summary>
    Public Property ActivityDate As DateTime
    ''' <summary>
    ''' Each size option is its own String flag defaulting to "N", so nothing in this class stops
    ''' more than one size from being set at once.
    ''' </summary>
    Public Property Size5F As String = "N"
    Public Property Size6F As String = "N"
    Public Property Size8F As String = "N"
    Public Property Size10F As String = "N"
    Public Property Size12F As String = "N"
    Public Property Size14F As String = "N"
    Public Property Size16F As String = "N"
    Public Property Size18F As String = "N"
    Public Property RightNostril As String = "N"
    Public Property LeftNostril As String = "N"
    Public Property OralActivity As String = "N"
    Public Property IntactPatent As String = "N"
    Public Property PlacedInStomach As String = "N"
    Public Property Kinked As String = "N"
    Public Property Occlusion As String = "N"
    Public Property Dislodged As String = "N"
    Public Property AccidentalRemoval As String = "N"
    Public Property Confirm_Aspiration As String = "N"
    Public Property Confirm_Ascultation As String = "N"
    Public Property Confirm_Xray As String = "N"
    Public Property Flushed As String = "N"
    Public Property Secured As String = "N"
    Public Property ContinuousDrainage As String = "N"
    Public Property AdhesiveChanged As String = "N"
    Public Property Removed As String = "N"
    Public Property Others As String = ""
    Public Property InsertedDoCode As String = ""
    Public Property SlnoInsertion As String = ""
    Public Property DateRqd As String = ""
    ''' <summary>
    ''' UserMode defaults to "D", as it does in ArterialLineDto.
    ''' </summary>
    Public Property UserMode As String = "D"
End Class
