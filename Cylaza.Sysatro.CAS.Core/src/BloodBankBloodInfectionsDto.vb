''' <summary>
''' Groups nine string flags, each preset to "N" by the constructor, with an optional list of
''' BIC_CODE entries held as BloodInfectionamesDTO items.
''' </summary>
Public NotInheritable Class BloodBankBloodInfectionsDto
	Public Sub New()
		AbnormalHb = "N"
		AntiHiv = "N"
		HBSAG = "N"
		HCV = "N"
		HIGHLOWBP = "N"
		IRREGUD_ANTIB = "N"
		MP = "N"
		SURGICAL_CAUSE = "N"
		VDRL = "N"
	End Sub

	Public Property AbnormalHb As String
	Public Property AntiHiv As String
	Public Property HBSAG As String
	Public Property HCV As String
	Public Property HIGHLOWBP As String
	Public Property IRREGUD_ANTIB As String
	Public Property MP As String
	Public Property SURGICAL_CAUSE As String
	Public Property VDRL As String
    ''' <summary>
    ''' The constructor does not set this list, so it stays Nothing until a caller assigns one.
    ''' </summary>
    Public Property InfectNames As List(Of BloodInfectionamesDTO)
End Class

Public Class BloodInfectionamesDTO
    Public Sub New()
        BIC_CODE = ""
    End Sub
    Public Property BIC_CODE As String
End Class
