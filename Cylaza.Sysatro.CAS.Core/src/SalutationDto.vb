''' <summary>
''' Unlike the records around it, it does not inherit DTO, and all its strings start as Nothing and
''' Active as False.
''' </summary>
Public Class SalutationDto

    Public Property SaCode As String
    Public Property SaName As String
    Public Property SaAlias As String
    Public Property SaUserCode As String
    Public Property EditDate As DateTime
    Public Property Active As Boolean


End Class
