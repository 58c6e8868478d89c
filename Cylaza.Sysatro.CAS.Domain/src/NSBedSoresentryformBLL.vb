' Passes bed-sore entry loads, saves and print loads straight to a new NSBedSoresentryformDAL
' created inside each method, so no state is kept between calls. Arguments go through unchanged,
' and the DAL's DataTable or Boolean is returned as is.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSBedSoresentryformBLL
  Public Function LoadBedSoresDetails(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "") As DataTable
    Dim _NSBedSoresentryformDAL As New NSBedSoresentryformDAL
    Return _NSBedSoresentryformDAL.LoadBedSoresDetails(PtNo, IpNo, slno)
  End Function

  ''' <summary>
  ''' mode defaults to an empty string when the caller omits it and is handed on unchanged.
  ''' </summary>
  Public Function SaveBedSoresDetails(_NSBedSoresDto As NSBedSoresentryformDto, Optional mode As String = "") As Boolean
    Dim _NSBedSoresentryformDAL As New NSBedSoresentryformDAL
    Return _NSBedSoresentryformDAL.SaveBedSoresDetails(_NSBedSoresDto, mode)
  End Function
  Public Function LoadBedSoresDetailsforPrint(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "") As DataTable
    Dim _NSBedSoresentryformDAL As New NSBedSoresentryformDAL
    Return _NSBedSoresentryformDAL.LoadBedSoresDetailsforPrint(PtNo, IpNo, slno)
  End Function
End Class
