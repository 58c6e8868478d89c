''' <summary>
''' Carries one drain or tube record as settable properties with no logic of its own. Its yes/no
''' fields are strings that start as "N", its free-text fields start as "", and its identifying
''' codes and ActivityDate keep their type defaults until a caller assigns them.
''' </summary>
Public Class DrainsTubesDto

    ''' <summary>
    ''' PatNo through UsCode have no initializer, so they stay Nothing, not "", until a caller sets
    ''' them.
    ''' </summary>
    Public Property PatNo As String
    Public Property IpNo As String
    Public Property DoCode As String
    Public Property BedCode As String
    Public Property ThCode As String
    Public Property UsCode As String
    Public Property Activity As String = ""
    ''' <summary>
    ''' ActivityDate is a value type, so an unset record holds DateTime.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public Property ActivityDate As DateTime
    Public Property TubeDrainType As String = ""
    Public Property InsertedDoCode As String = ""
    ''' <summary>
    ''' Each flag down to Removed is a String defaulting to "N", and any other text written to it is
    ''' stored unchanged.
    ''' </summary>
    Public Property IntactPatent As String = "N"
    Public Property Kinked As String = "N"
    Public Property Occluded As String = "N"
    Public Property Dislodged As String = "N"
    Public Property DrainingAdequate As String = "N"
    Public Property NotDraining As String = "N"
    Public Property IncreasedDrain As String = "N"
    Public Property Oscillating As String = "N"
    Public Property Tidaling As String = "N"
    Public Property Leaking As String = "N"
    Public Property AccidentalRemoval As String = "N"
    Public Property Color_Bloody As String = "N"
    Public Property Color_BloodTinged As String = "N"
    Public Property Gauge_Serous As String = "N"
    Public Property Gauge_Serosaguinous As String = "N"
    Public Property Gauge_StrawColoured As String = "N"
    Public Property Gauge_ClearFluid As String = "N"
    Public Property Gauge_Cloudy As String = "N"
    Public Property Gauge_Yellow As String = "N"
    Public Property Flushed As String = "N"
    Public Property Secured As String = "N"
    Public Property ContinuousDrainage As String = "N"
    Public Property AdhesiveChanged As String = "N"
    Public Property Removed As String = "N"
    Public Property Other As String = ""
    Public Property SlnoInsertion As String = ""
    ''' <summary>
    ''' DateRqd is a String, so nothing here parses or checks it as a date.
    ''' </summary>
    Public Property DateRqd As String = ""
    Public Property UserMode As String = "D"

End Class
