' Forwards medication error form lookups, serial number fetches and saves to one
' NSMedicationErrorFormDAL held in a field, so every call on the same BLL object reuses that DAL
' instance.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class NSMedicationErrorFormBLL
    Dim _NSMedicationErrorFormDAL As New NSMedicationErrorFormDAL
    Public Function GetMedication(ByVal patno As String, Optional ByVal sWord As String = "") As DataTable
        Return _NSMedicationErrorFormDAL.GetMedication(patno, sWord)

    End Function
    ''' <summary>
    ''' Getslno takes no input and getserialno takes patno and ipno; both return the DAL's String as
    ''' is.
    ''' </summary>
    Public Function Getslno() As String
        Return _NSMedicationErrorFormDAL.Getslno()
    End Function
    ''' <summary>
    ''' mode defaults to an empty string.
    ''' </summary>
    Public Function SaveMedicationError(ByVal MedicationError As MedicationErrorFormDto, Optional mode As String = "") As Boolean
   Return _NSMedicationErrorFormDAL.SaveMedicationError(MedicationError, mode)

  End Function
    Public Function Getmedicationsearch(ByVal PTNO As String) As DataTable
        Return _NSMedicationErrorFormDAL.Getmedicationsearch(PTNO)

    End Function
    Public Function Getmedicationsearchload(ByVal slno As String) As DataTable
        Return _NSMedicationErrorFormDAL.Getmedicationsearchload(slno)

    End Function
    Public Function getserialno(ByVal patno As String, ByVal ipno As String) As String
        Return _NSMedicationErrorFormDAL.getserialno(patno, ipno)

    End Function
End Class
