' Forwards package-booking and portal-patient lookups to PackagebookingDAL. A temporary data-layer
' object is built inside each Return expression, so nothing is kept between calls.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class PackagebookingBLL
    Public Function checkpackbook(ByVal mhcode As String) As DataTable

        Return (New PackagebookingDAL).checkpackbook(mhcode)

    End Function
    ''' <summary>
    ''' pdate is a Date rather than a string key and is passed unchanged along with mhcode.
    ''' </summary>
    Public Function get_packbookdata(ByVal mhcode As String, ByVal pdate As Date) As DataTable

        Return (New PackagebookingDAL).get_packbookdata(mhcode, pdate)

    End Function

    Public Function get_portalpatients(ByVal punslno As String, ByVal memslno As String, ByVal docode As String) As DataTable

        Return (New PackagebookingDAL).get_portalpatients(punslno, memslno, docode)

    End Function

End Class
