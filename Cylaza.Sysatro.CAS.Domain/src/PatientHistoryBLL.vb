' Patient personal-history operations, each delegating to a new PersonalHistoryDAL. They cover
' lookups for occupations, marital status and dictionary words, and loaders for personal and past
' history. Only Create runs the private IsValid check before writing. Save goes straight to the
' DAL with no check.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class PatientHistoryBLL

    Public Function GetOccupations(Optional ByVal sFilter As String = "") As DataTable
        Dim obDal As New PersonalHistoryDAL
        Return obDal.GetOccupations(sFilter)
    End Function
    Public Function GetMaritalStatus(Optional ByVal sFilter As String = "", Optional ByVal Orderby As String = "") As DataTable
        Dim obDal As New PersonalHistoryDAL
        Return obDal.GetMaritalStatus(sFilter, Orderby)
    End Function
    Public Function Create(ByVal _phDto As PersonalHistoryDto) As Boolean
        'Business Logic Before Saving
        Dim obDal As New PersonalHistoryDAL
        ' AndAlso would skip the DAL call if IsValid returned False, but IsValid throws instead. A
        ' blank PtNo therefore reaches the caller as an exception, not as a False result.
        Return IsValid(_phDto) AndAlso obDal.Create(_phDto)
    End Function

    ''' <summary>
    ''' When NoOfWords is omitted, the DAL is asked for 50 words.
    ''' </summary>
    Public Function GetDictionaryWords(ByVal sFilter As String, Optional ByVal NoOfWords As Integer = 50) As DataTable
        Dim obDal As New PersonalHistoryDAL
        Return obDal.GetDictionaryWords(sFilter, NoOfWords)
    End Function

    Public Function Save(ByVal _phDto As PersonalHistoryDto) As Boolean
        Dim obDal As New PersonalHistoryDAL
        Return obDal.Save(_phDto)
    End Function
    Public Function LoadPersonalHistory(ByVal PT_NO As String) As DataTable
        Dim _Personalhistorydal As New PersonalHistoryDAL
        Return _Personalhistorydal.LoadPersonalHistory(PT_NO)
    End Function

    Public Function LoadPastHistoryCD(ByVal PT_NO As String, ByVal DO_CODE As String, ByVal VSC_SLNO As String, Optional ByVal PrevData As String = "") As DataTable
        Dim _Personalhistorydal As New PersonalHistoryDAL
        Return _Personalhistorydal.LoadPastHistoryCD(PT_NO, DO_CODE, VSC_SLNO, PrevData)
    End Function
    Private Function IsValid(ByVal _phDto As PersonalHistoryDto) As Boolean
        'Check for the Business validations
        If _phDto.PtNo.Trim.Length = 0 Then
            Throw New System.Exception("Patient Number cannot be blank.")
        End If
        Return True
    End Function
End Class
