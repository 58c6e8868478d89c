''' <summary>
''' Holds one urine microscopy result: the UMR_ finding fields, remarks, and bill, outlet and entry
''' details. It implements ILabVerificationCheckDTO through ReturnRemark and ReturnStatus. Its own
''' String fields start empty, its two Boolean flags start False, and UMR_EntryDate starts at
''' DateTime.MinValue.
''' </summary>
Public Class UrineMicroscopyResultEntryDto
    Implements ILabVerificationCheckDTO
    Public Property UMR_PusCells As String = ""
    Public Property UMR_RBC As String = ""
    Public Property UMR_Epith As String = ""
    Public Property UMR_Crystal As String = ""
    Public Property UMR_Cast As String = ""
    Public Property UMR_Parasite As String = ""
    Public Property UMR_Remarks As String = ""
    Public Property UMR_EnteredBy As String = ""
    Public Property UMR_SerialNo As String = ""
    Public Property UMR_OutLet As String = ""
    Public Property UMR_EntryDate As DateTime = nothing
    Public Property UMR_BillBookNo As String = ""
    Public Property UMR_User As String = ""
    Public Property UMR_Test As String = ""
    Public Property UMR_GroupOfTest As String = ""
    Public Property UMR_BillNo As String = ""
    Public Property UMR_ProvisionalResult As Boolean = False
    Public Property UMR_HideResult As Boolean = False
    ''' <summary>
    ''' Unlike the UMR_ fields, the two interface properties have no initializer, so they start as
    ''' Nothing until they are set.
    ''' </summary>
    Public Property ReturnRemark As String Implements ILabVerificationCheckDTO.ReturnRemark
    Public Property ReturnStatus As String Implements ILabVerificationCheckDTO.ReturnStatus
End Class
