''' <summary>
''' Carries three string keys that default to empty, a Remarks value that starts as Nothing, and a
''' ready-made ApprovalRequisitionItem list.
''' </summary>
Public Class ApprovalRequisitionDto

    Public Property SrcSlno As String = ""
    Public Property SrcAprType As String = ""
    Public Property SrcMhCode As String = ""
    Public Property ApprovalRequisition As List(Of ApprovalRequisitionItem) = New List(Of ApprovalRequisitionItem)
    Public Property Remarks As String
End Class
