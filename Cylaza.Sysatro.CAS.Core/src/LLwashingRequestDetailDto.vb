''' <summary>
''' Carries one item line of a washing request, with rates, amounts and approval fields, plus three
''' Boolean flags that record whether the line was edited, removed or saved.
''' </summary>
Public NotInheritable Class LLwashingRequestDetailDto
    Public Property WashingSerial As String
    Public Property Item As String
    Public Property Qty As Integer
    Public Property WashStatus As String
    Public Property IronStatus As String
    Public Property WashRate As Double
    Public Property IronRate As Double
    Public Property WashAmount As Double
    Public Property IronAmount As Double
    Public Property TotalAmount As Double
    Public Property ApproveStatus As String
    Public Property RejectStatus As String
    Public Property AorRdate As DateTime
    Public Property Vendor As String
    Public Property User As String

    ''' <summary>
    ''' The flags default to False, and this class never sets them.
    ''' </summary>
    Public Property IsEdited As Boolean
    Public Property IsRemoved As Boolean
    Public Property IsSaved As Boolean
End Class
