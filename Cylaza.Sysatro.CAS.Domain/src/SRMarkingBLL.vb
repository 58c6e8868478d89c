' Saves a list of serialized-item return markings by passing it, with an optional item count
' string, to a new SRMarkingDAL and returning its Boolean result.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Collections.Generic
Public Class SRMarkingBLL
    Public Function SaveSRMarkingData(ByVal ListSRMarkingDto As List(Of SRMarkingDto), Optional ByVal CountOfItems As String = "") As Boolean
        Dim sResult As Boolean
        Dim oSRMarking As SRMarkingDAL
        oSRMarking = New SRMarkingDAL
        sResult = oSRMarking.SaveSRMarkingData(ListSRMarkingDto, CountOfItems)
        Return sResult
    End Function
End Class
