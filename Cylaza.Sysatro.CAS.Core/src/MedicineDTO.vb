''' <summary>
''' Bundles generic, medicine, dosage, route, unit and remark values in a sealed subclass of DTO
''' with no logic.
''' </summary>
Public NotInheritable Class MedicineDto : Inherits DTO
    Public Property GenericCode As String
    Public Property GenericName As String
    Public Property MedicineCode As String
    Public Property MedicineName As String
    Public Property DoctorCode As String
    Public Property RemarksCode As String
    Public Property Remarks As String
    Public Property FrequencyCode As String
    Public Property PeriodType As String
    Public Property Period As String
    Public Property ConsultType As String
    Public Property RemarksAlias As String
    Public Property Dosage As String
    Public Property Favourites As Boolean
    Public Property UnCode As String
    Public Property DefaultRouteCode As String
    Public Property DefaultRoute As String
    Public Property DefaultUOMCode As String
    Public Property DefaultUOM As String
    Public Property DefaultStrength As String
    ''' <summary>
    ''' Unlike the other codes, this one is an Integer, so an unset value reads as 0 rather than
    ''' Nothing.
    ''' </summary>
    Public Property ExternalMedicineCode As Integer
    ''' <summary>
    ''' Date is a value type, so an unset FromDate or ToDate reads as Date.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public Property FromDate As Date
    Public Property ToDate As Date
    Public Property ChkIncludeFavMedi As Boolean
    ''' <summary>
    ''' Qty and defaultDosage are numeric, while Dosage above is text.
    ''' </summary>
    Public Property Qty As Double
    Public Property defaultDosage As Double
End Class
