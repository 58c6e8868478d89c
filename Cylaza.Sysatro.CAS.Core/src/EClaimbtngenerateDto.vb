''' <summary>
''' Gathers Boolean flags, which are all False until set, along with text codes, an Fdate-to-Tdate
''' range and file names. It does not extend DTO. Neither child list is created here, so
''' RequestedComponents and SubComponents stay Nothing until a caller assigns them.
''' </summary>
Public Class EClaimbtngenerateDto
    Public Property hidrefno As String
    Public Property subrefno As Integer
    Public Property ChkTop As Boolean
    Public Property UserID As String
    Public Property topclaim As String
    Public Property ChkExclude As Boolean

    Public Property ChkInclude As Boolean

    Public Property ChkPharmonly As Boolean

    Public Property ChkNetwork As Boolean


    Public Property TPAval As String

    Public Property Insval As String

    Public Property SplitVal As String

    Public Property MHCode As String

    Public Property HospMulti As String

    Public Property Filepath As String

    Public Property Fdate As Date

    Public Property Tdate As Date

    Public Property XMLFilename As String

    Public Property NonStdCode As String

    Public Property CeedMsg As String
    Public Property RequestedComponents As List(Of EclaimbtngeneratedgecalimDto)
    Public Property SubComponents As List(Of EclaimbtngeneratedgNwInsDto)
End Class
