''' <summary>
''' Exposes a status and a remark as two read-write string properties.
''' </summary>
Public Interface ILabVerificationCheckDTO
    Property ReturnStatus As String
    Property ReturnRemark As String

End Interface
