''' <summary>
''' Holds one timed element of the InOutItem list on IntakeOutputDto. Many values come in groups of
''' two strings and a Double, such as ITEM_ORNAME, ITEM_OR and VALUE_ORA, or OUT_BLADDERITEMNAME,
''' OUT_BLADDERITEMCODE and OUT_BLADDER. Other Doubles stand alone, such as OUT_DRAIN1 to
''' OUT_DRAIN4. Every Double starts at 0.0 and every String empty, so an unset member reads as zero
''' or empty, never Nothing. INTIME and IN_ENTRYDT start at the Date default and INFUSION_SLNO at 0.
''' No property checks or updates another, so keeping the members of a group consistent is left to
''' callers.
''' </summary>
Public Class IntakeOuttakeItemsClass
    Public Property INTIME As DateTime
    Public Property ITEM_ORNAME As String = ""
    Public Property ITEM_OR As String = ""
    Public Property VALUE_ORA As Double = 0.0

    Public Property ITEM_PARNAME As String = ""
    Public Property ITEM_PAR As String = ""
    Public Property VALUE_PAR As Double = 0.0

    Public Property ITEM_OTHNAME As String = ""
    Public Property ITEM_OTH As String = ""
    Public Property VALUE_OTH As Double = 0.0


    Public Property OUT_URINE As String = ""
    Public Property ION_GILOSERYANTUBE As Double = 0.0

    Public Property IOC_GILOSEOTHERITCODE As String = ""
    Public Property ION_GILOSEOTHER As Double = 0.0
    Public Property ION_DRAIN As Double = 0.0
    Public Property IOC_GILOSESTOOL As String = ""
    Public Property IOC_REMARKS As String = ""
    Public Property OUT_DRAIN1 As Double = 0.0
    Public Property OUT_DRAIN2 As Double = 0.0
    Public Property OUT_DRAIN3 As Double = 0.0
    Public Property OUT_DRAIN4 As Double = 0.0
    Public Property OUT_NGT As Double = 0.0
    Public Property OUT_OTHITEMNAME As String = ""
    Public Property OUT_OTHITEM As String = ""
    Public Property OUT_OTHVALUE As Double = 0.0
    Public Property INSLNO As String = ""
    Public Property IN_CANCEL As String = ""
    Public Property IN_SAVED As String = ""
    Public Property IN_ENTRYDT As Date
    Public Property NGT_OUT As Double = 0.0
    Public Property INFUSION_SLNO As Integer
    Public Property ION_BLADDERITEMNAME As String = ""
    Public Property ION_BLADDERITEMCODE As String = ""
    Public Property ION_BLADDER As Double = 0.0

    Public Property OUT_BLADDERITEMNAME As String = ""
    Public Property OUT_BLADDERITEMCODE As String = ""
    Public Property OUT_BLADDER As Double = 0.0
    Public Property nIntakeNGT As Double = 0.0


End Class
