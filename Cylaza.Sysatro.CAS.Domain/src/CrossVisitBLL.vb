' Forwards cross-visit saves and lookups to CrossVisitDAL, creating a new DAL object inside every
' method, so no state is kept between calls and results come back unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class CrossVisitBLL



    Public Function SaveCrossVisitEntry(ByVal CrossVistDto As CrossVisitDto) As Boolean
        Dim _CrossVisitModule As New CrossVisitDAL
        Return _CrossVisitModule.SaveCrossVisitEntry(CrossVistDto)
    End Function
    Public Function GetAllVisitByIpNo(ByVal _IpNo As String) As DataTable
        Dim _CrossVisitModule As New CrossVisitDAL
        Return _CrossVisitModule.GetAllVisitByIpNo(_IpNo)
    End Function
    ''' <summary>
    ''' sFrom defaults to an empty string, and the Integer comes straight from the DAL.
    ''' </summary>
    Public Function CheckCrossVisitAvailable(ByVal IpNo As String, ByVal docode As String, Optional ByVal sFrom As String = "") As Integer
        Dim _CrossVisitModule As New CrossVisitDAL
        Return _CrossVisitModule.CheckCrossVisitAvailable(IpNo, docode, sFrom)
    End Function


End Class
