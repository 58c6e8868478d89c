' Forwards saves and vitals lookups for discharge trans notes to DischargeTransNotesDAL, creating
' a new DAL object on each call and returning its result unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class DischargeTransNotesBll
    ''' <summary>
    ''' Only the data layer interprets Mode.
    ''' </summary>
    Function SaveEditDischargeTransNotes(ByVal _dischargeTransDto As DischargeTranNotesDto, _
                                    Optional ByVal Mode As Char = "") As Boolean

        Dim _disTransNtsDal As New DischargeTransNotesDAL
        Return _disTransNtsDal.SaveEditDischargeTransNotes(_dischargeTransDto, Mode)

    End Function
    Public Function LoadVitals(ByVal ipno As String) As DataTable
        Dim _Dtlf As New DischargeTransNotesDAL
        Return _Dtlf.LoadVitals(ipno)
    End Function

End Class
