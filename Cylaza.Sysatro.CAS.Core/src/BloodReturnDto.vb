''' <summary>
''' Carries one blood return record as plain properties on top of the DTO base class; its strings
''' start empty and the wastage quantity starts at zero.
''' </summary>
Public Class BloodReturnDto
    Inherits DTO
    Public Property BRC_SLNO As String = String.Empty
    Public Property BR_CODE As String = String.Empty
    ''' <summary>
    ''' The Date properties have no initializer, so they hold Date.MinValue until set.
    ''' </summary>
    Public Property BRD_RETURNDATE As Date
    Public Property US_CODE As String = String.Empty
    Public Property BRD_EDDATE As Date

    Public Property MH_CODE As String = String.Empty
    Public Property BCSD_FINALBAGNO As String = String.Empty
    Public Property BRC_STATUS As String = String.Empty
    Public Property BRC_REMARKS As String = String.Empty
    Public Property BRN_FFPTHAWINGHR As String = String.Empty
    Public Property BRN_FFPTHAWINGMIN As String = String.Empty
    Public Property BRN_WASTAGEQTY As Double = 0.0

End Class
