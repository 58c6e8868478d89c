''' <summary>
''' Reorder levels and ABC class of one item in one store (PSTMEDDETL), as the reorder and ABC
''' updation screens save them.
''' </summary>
Public Class ReOrderUpdationStoreDTO
    Public Property ItemCode As String = ""
    Public Property RackCode As String = ""
    Public Property ItcClass As String = ""
    Public Property MaxQty As Double = 0.0
    Public Property MinQty As Double = 0.0
    Public Property MinReQty As Double = 0.0
    Public Property MedReQty As Double = 0.0
    Public Property MaxReQty As Double = 0.0
End Class
