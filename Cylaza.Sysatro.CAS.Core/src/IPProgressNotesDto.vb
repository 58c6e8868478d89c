' DTO subclass for one set of rounds notes. The observations are strings, the serial number is
' Int64, and drainage volume and pain score are Int32.
Imports Cylaza.Sysatro.CAS.Infrastructure

Public Class IPProgressNotesDto : Inherits DTO

    Public Property IRN_SLNO As Int64
    Public Property IRC_ROUNDSDO_CODE As String
    Public Property IRC_PAIN As String
    Public Property IRC_SLEEP As String
    Public Property IRC_MOTION As String
    Public Property IRC_URINE As String
    Public Property IRC_DRAINAGE As String
    Public Property IRC_DRESSING As String
    Public Property IRC_REMARKS As String
    Public Property IRN_DRAINAGEVOL As Int32
    Public Property CV_SLNO As String
    Public Property IRC_TREATFINISH As String
    Public Property IRD_ROUNDSDATE As DateTime
    ''' <summary>
    ''' String form of the rounds date, held beside IRD_ROUNDSDATE. Nothing in this class keeps the
    ''' two values in step.
    ''' </summary>
    Public Property IRD_ROUNDSDATESelect As String
    Public Property TR_SLNO As String
    Public Property IRC_DIET As String
    Public Property IRN_PAINSCORE As Int32
    Public Property IRC_NUTRITION As String
    Public Property IRC_POSTED As String
    Public Property IRC_DESIRED As String
    Public Property CarePlan As String
    Public Property PrevVsdDate As DateTime
    ''' <summary>
    ''' This is the only property with a default, so NotesType is empty rather than Nothing on a new
    ''' instance.
    ''' </summary>
    Public Property NotesType As String = ""
End Class
