''' <summary>
''' Gathers one visit's laser hair removal screening answers together with its medication and
''' treatment rows. The two lists are created with the instance, so callers can add
''' MedicationDetails and TreatmentDetails items directly without a null check, while the screening
''' answers are Strings that default to empty.
''' </summary>
Public Class LaserHairRemovalDto
    Public Property ipopstatus As String = ""
    Public Property pregnancy As String = ""
    Public Property BleedingAbnormality As String = ""
    Public Property psoriasis As String = ""
    Public Property diabetes As String = ""
    Public Property ptno As String = ""
    Public Property docode As String = ""
    Public Property visitno As String = ""
    Public Property mhcode As String = ""
    ''' <summary>
    ''' New Date yields Date.MinValue, so an unassigned visit date can be told apart from any real
    ''' one.
    ''' </summary>
    Public Property visitdate As Date = New Date
    Public Property usercode As String = ""

    Public Property EarlierSession As String = ""
    Public Property LastSession As String = ""
    Public Property HerpesSimplex As String = ""
    Public Property Epilepsy As String = ""
    Public Property KeloidalTendency As String = ""

    Public Property ListMedication As New List(Of MedicationDetails)
    Public Property ListTreatment As New List(Of TreatmentDetails)

End Class
Public Class MedicationDetails
    Public Property itcode As String = ""
    Public Property meddesc As String = ""
    Public Property medmark As String = ""
End Class
Public Class TreatmentDetails
    ''' <summary>
    ''' Treatment rows keep their numeric fields as Integer, so an unset one reads as 0 rather than
    ''' as an empty string like the String properties.
    ''' </summary>
    Public Property TrSlno As Integer
    Public Property Trdate As Date = New Date
    Public Property TrFluence As Integer
    Public Property Pulse As Integer
    Public Property Trcode As Integer
    Public Property teSideEffect As Integer
    Public Property Remarks As String = ""
End Class
