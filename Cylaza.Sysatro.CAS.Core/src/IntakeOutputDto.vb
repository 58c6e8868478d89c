''' <summary>
''' Extends DTO with Double and String properties for one entry, plus an InOutItem list of
''' IntakeOuttakeItemsClass objects, which is how the two types connect. The list is created with
''' each instance, so items can be added at once without a Nothing check. Doubles start at 0.0,
''' strings empty, and INDATE at the Date default. Nothing here keeps the SUM and BALANCE properties
''' in step with the list; they hold whatever callers assign.
''' </summary>
Public Class IntakeOutputDto
    Inherits DTO
    Public Property SLNO As String = ""
    Public Property INDATE As Date
    Public Property ORA_SUM As Double = 0.0
    Public Property PAR_SUM As Double = 0.0
    Public Property OTH_SUM As Double = 0.0
    Public Property NGT_SUM As Double = 0.0
    Public Property DRAIN_SUM As Double = 0.0
    Public Property URI_SUM As Double = 0.0
    Public Property OTHOP_SUM As Double = 0.0
    Public Property ISN_BLADDER As Double = 0.0
    Public Property ISN_GILOSERYANTUBE As Double = 0.0
    Public Property ISN_GILOSEOTHER As Double = 0.0
    Public Property WEIGHT As Double = 0.0
    Public Property INTAKE_SUM As Double = 0.0
    Public Property OUTPUT_SUM As Double = 0.0
    Public Property BALANCE As Double = 0.0
    Public Property IPNO As String = ""
    Public Property US_CODE As String = ""
    Public Property NGTOUT_SUM As Double = 0.0

    Public Property InOutItem As New List(Of IntakeOuttakeItemsClass)
    Public Property INBLADDER_SUM As Double = 0.0
    Public Property OUTBLADDER_SUM As Double = 0.0
    Public Property nIntakeNGTSUM As Double = 0.0

End Class
