''' <summary>
''' Carries one returned-bag record as flat string fields plus a received date. There is no
''' constructor, so every string starts as Nothing and BRC_RECVDON starts as Date.MinValue.
''' </summary>
Public NotInheritable Class BloodBankPendinReturnedBagDTO
    Public Property LT_CODE As String
    Public Property BRC_MARKUSCODE As String
    Public Property BRC_RECVDON As Date
    Public Property BRC_RECVDREMARKS As String
    Public Property BRC_RECVDBAGSTATUS As String
    Public Property BRC_SLNO As String
    Public Property BCSD_FINALBAGNO As String
    Public Property BBCM_ISSUE As String
    Public Property BBCM_RETURN As String
    Public Property BBCM_UNUSEFUL As String
    Public Property BCSD_ISSUEDSTATUS As String
    Public Property MH_CODE As String
    Public Property BloodBagStatus As String
End Class
