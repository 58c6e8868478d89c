''' <summary>
''' Holds two flat property bags with the same nine fields. Only NurseLineTubeSett adds
''' LineTubeList, a list of its own type, so one instance can carry further rows.
''' </summary>
Public Class NurseLineTubeSett
    Public Property lan_slno As Integer
    Public Property ltc_maindesc As String = ""
    Public Property lac_activity As String = ""
    Public Property ltn_slno As Integer
    Public Property ltc_status As String = ""
    Public Property us_code As String = ""
    Public Property lad_entdate As Date
    Public Property lad_edtdate As Date
    Public Property lan_order As Integer
    ''' <summary>
    ''' The list is created for each new instance, so it is never Nothing at first and can be added
    ''' to straight away.
    ''' </summary>
    Public Property LineTubeList As New List(Of NurseLineTubeSett)


End Class

Public Class NurseLineTube
    Public Property lan_slno As Integer
    Public Property ltc_maindesc As String = ""
    Public Property lac_activity As String = ""
    Public Property ltn_slno As Integer
    Public Property ltc_status As String = ""
    Public Property us_code As String = ""
    Public Property lad_entdate As Date
    Public Property lad_edtdate As Date
    Public Property lan_order As Integer

End Class
