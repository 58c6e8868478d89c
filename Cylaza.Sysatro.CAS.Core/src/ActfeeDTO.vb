''' <summary>
''' Sealed DTO subclass holding seven values; every String starts empty rather than Nothing, and
''' VSD_DATE starts at Date.MinValue.
''' </summary>
Public NotInheritable Class ActfeeDTO
    Inherits DTO
    Public Property DO_CODE As String = ""
    Public Property VSD_DATE As Date
    Public Property ATN_VISITS As String = ""

    Public Property ATC_ENT As String = ""

    Public Property VSC_SLNO As String = ""

    Public Property PT_NO As String = ""

    Public Property VSC_MHCODE As String = ""

End Class
