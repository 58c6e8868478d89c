''' <summary>
''' Holds one urinary catheter record as plain settable properties, with no behaviour. Catheter
''' size, type and lumen are each spread over separate "N"-defaulted string flags rather than single
''' values, so a reader must scan the whole group to find which one was set. The identifying codes
''' start as Nothing, ActivityDate starts as DateTime.MinValue, and the text fields start as "".
''' </summary>
Public Class UrinaryCathetralDto

    ''' <summary>
    ''' PatNo through UsCode have no initializer, so they are Nothing until assigned.
    ''' </summary>
    Public Property PatNo As String
    Public Property IpNo As String
    Public Property DoCode As String
    Public Property BedCode As String
    Public Property ThCode As String
    Public Property UsCode As String
    Public Property Activity As String = ""
    ''' <summary>
    ''' As a DateTime, this reads DateTime.MinValue when it is never set.
    ''' </summary>
    Public Property ActivityDate As DateTime
    ''' <summary>
    ''' Size5F to Size24F are independent flags, so nothing in the class stops several of them from
    ''' holding a value other than "N" at once.
    ''' </summary>
    Public Property Size5F As String = "N"
    Public Property Size6F As String = "N"
    Public Property Size8F As String = "N"
    Public Property Size10F As String = "N"
    Public Property Size12F As String = "N"
    Public Property Size14F As String = "N"
    Public Property Size16F As String = "N"
    Public Property Size18F As String = "N"
    Public Property Size20F As String = "N"
    Public Property Size22F As String = "N"
    Public Property Size24F As String = "N"
    ''' <summary>
    ''' The type flags and the lumen flags below are likewise separate, with no rule tying them to a
    ''' single choice.
    ''' </summary>
    Public Property Type_Foleys As String = "N"
    Public Property Type_Silicon As String = "N"
    Public Property Type_SiliconCoat As String = "N"
    Public Property Type_Rubber As String = "N"
    Public Property Lumen_Single As String = "N"
    Public Property Lumen_Double As String = "N"
    Public Property Lumen_Triple As String = "N"
    Public Property AsepticTechniq As String = "N"
    Public Property ImmediateDrain As String = "N"
    Public Property SecuredCatheter As String = "N"
    Public Property ContinuousDrainage As String = "N"
    Public Property HangedBlwLvl As String = "N"
    Public Property CatheterCare As String = "N"
    Public Property PerinealCare As String = "N"
    Public Property RemovedCatheter As String = "N"
    Public Property BladderIrrigation As String = "N"
    Public Property Clamped As String = "N"
    Public Property DrainOfUrine As String = "N"
    Public Property DocOrder As String = "N"
    Public Property Refused As String = "N"
    Public Property TubeOcclusion As String = "N"
    Public Property MonitoringStopped As String = "N"
    Public Property DueForChange As String = "N"
    Public Property AccidentalRmvl As String = "N"
    Public Property RemovedBefore48hrs As String = "N"
    ''' <summary>
    ''' This free-text field is named Others here, whereas the drain record names its equivalent
    ''' Other.
    ''' </summary>
    Public Property Others As String = ""
    Public Property InsertedDoCode As String = ""
    Public Property SlnoInsertion As String = ""
    ''' <summary>
    ''' DateRqd is kept as a String, so no date parsing happens here.
    ''' </summary>
    Public Property DateRqd As String = ""
    ''' <summary>
    ''' Every new instance starts with UserMode set to "D".
    ''' </summary>
    Public Property UserMode As String = "D"

End Class
