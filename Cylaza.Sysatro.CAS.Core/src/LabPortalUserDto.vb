' DTO subclass that holds one portal user's account, contact and role data, plus per-feature
' access flags.
Imports Cylaza.Sysatro.CAS.Infrastructure

Public Class LabPortalUserDto : Inherits DTO

    Public Property LPN_SLNO As Integer
    Public Property LPC_Name As String
    Public Property LPC_password As String
    Public Property LPC_DisplayName As String
    Public Property LPC_Mobile As String
    Public Property LPC_Email As String
    Public Property LPC_UserType As String
    Public Property LPN_Active As Integer
    Public Property LPD_EDDate As Date
    Public Property US_CODE As String
    Public Property RH_CODE As String
    ''' <summary>
    ''' These five access flags default to "N". The other properties, except DefLPUserCode, have no
    ''' initializer.
    ''' </summary>
    Public Property LPC_DASHBOARD As String = "N"
    Public Property LPC_LABRESULT As String = "N"
    Public Property LPC_LABPRINT As String = "N"
    Public Property LPC_LABDUPLPRINT As String = "N"
    Public Property LPC_REPORTS As String = "N"
    Public Property MhCode As String
    Public Property DefLPUserCode As String = ""

End Class
