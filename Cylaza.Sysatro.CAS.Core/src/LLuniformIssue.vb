''' <summary>
''' Bundles two independent lists: UnfrmISSUElist of LLuniformIssueDTL rows and TransactionHistory
''' of LLuniformIssueHistory rows. Both start as Nothing, and nothing here links an entry in one
''' list to the other.
''' </summary>
Public NotInheritable Class LLuniformIssue
    Public Property UnfrmISSUElist() As List(Of LLuniformIssueDTL)
        Get
            Return _UnfrmISSUElist
        End Get
        Set(ByVal value As List(Of LLuniformIssueDTL))
            _UnfrmISSUElist = value
        End Set
    End Property
    Private _UnfrmISSUElist As List(Of LLuniformIssueDTL)


    Public Property TransactionHistory() As List(Of LLuniformIssueHistory)
        Get
            Return _TransactionHistory
        End Get
        Set(ByVal value As List(Of LLuniformIssueHistory))
            _TransactionHistory = value
        End Set
    End Property
    Private _TransactionHistory As List(Of LLuniformIssueHistory)

End Class
