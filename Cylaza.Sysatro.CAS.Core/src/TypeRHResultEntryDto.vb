''' <summary>
''' Carries one result entry record as auto-properties, with strings defaulting to empty and both
''' Boolean flags to False. ReturnRemark and ReturnStatus implement ILabVerificationCheckDTO and
''' start as Nothing.
''' </summary>
Public Class TypeRHResultEntryDto
    Implements ILabVerificationCheckDTO

#Region " Property "

    Public Property TRH_RHType As String = ""

    Public Property TRH_Remarks As String = ""

    Public Property TRH_EnteredBy As String = ""

    Public Property TRH_SerialNo As String = ""

    Public Property TRH_OutLet As String = ""

    ''' <summary>
    ''' Has no initializer, so it holds Date.MinValue until set, unlike the empty-string defaults
    ''' around it.
    ''' </summary>
    Public Property TRH_EntryDate As Date

    Public Property TRH_BillBookNo As String = ""

    Public Property TRH_User As String = ""

    Public Property TRH_Test As String = ""

    Public Property TRH_GroupOfTest As String = ""

    Public Property TRH_BillNo As String = ""

    Public Property TRH_ProvisionalResult As Boolean = False

    Public Property TRH_HideResult As Boolean = False

    Public Property TRH_MHCode As String = ""

    Public Property ReturnRemark As String Implements ILabVerificationCheckDTO.ReturnRemark
    Public Property ReturnStatus As String Implements ILabVerificationCheckDTO.ReturnStatus


#End Region

End Class
