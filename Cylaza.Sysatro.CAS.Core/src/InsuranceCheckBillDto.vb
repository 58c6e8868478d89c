''' <summary>
''' InsuranceCheckBillDto carries a bill header under insurance check: bill number, dates, bill and
''' credit amounts, the editing user and a one-character CheckStatus. It owns CheckedItemsList, a
''' list of InsuranceCheckBillDetailDto rows, each holding one checklist item with its status and
''' remarks plus the ModuleSerial and ModuleName. No property in either class has an initializer, so
''' CheckedItemsList is Nothing until it is assigned.
''' </summary>
Public NotInheritable Class InsuranceCheckBillDto
    Public Property EntryDate As DateTime
    Public Property BillAmount As Double
    Public Property BillDate As Date
    Public Property BillNo As String
    Public Property CreditAmount As Double
    Public Property EditDate As DateTime
    Public Property EditedUser As String
    Public Property CheckStatus As Char
    Public Property ModuleName() As String
    Public Property ModuleSerial() As String
    Public Property User() As String
    Public Property CheckedItemsList() As List(Of InsuranceCheckBillDetailDto)
    Public Property TopUpFlag() As String
    Public Property Subtype() As String
End Class

Public NotInheritable Class InsuranceCheckBillDetailDto
    Public Property ModuleSerial As String
    Public Property ModuleName As String
    Public Property CHeckListItem As String
    Public Property CheckedStatus As String
    Public Property checkedRemarks As String
End Class
