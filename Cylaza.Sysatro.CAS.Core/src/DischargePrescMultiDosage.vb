''' <summary>
''' Property bag for one dosage entry; integers start at 0 and strings at empty, so a new instance
''' contains no Nothing values.
''' </summary>
Public Class DischargePrescMultiDosage

    Public Property imIndex As Int32 = 0
    Public Property OpnKey As String = ""
    Public Property Dose As Int32 = 0
    Public Property Uom As String = ""
    Public Property UomCode As String = ""
    Public Property FreqName As String = ""
    Public Property FreqCode As String = ""
    Public Property FMCode As String = ""
    Public Property Period As Int32 = 0
    Public Property PeriodDays As String = ""

End Class
