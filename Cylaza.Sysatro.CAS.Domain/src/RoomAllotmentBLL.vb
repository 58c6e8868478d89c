' Forwards room allotment calls to RoomAllotmentDAL, creating a new DAL instance on every call and
' returning its DataTable or String result unchanged, so no state is kept between calls.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class RoomAllotmentBLL
    Public Function GetDoc(ByVal mhcode As String) As DataTable
        Dim roomDal As New RoomAllotmentDAL
        Return roomDal.GetDoc(mhcode)
    End Function

    Public Function GetData(ByVal docode As String, ByVal fdate As Date, ByVal tdate As Date, ByVal stat As String) As DataTable
        Dim roomDal As New RoomAllotmentDAL
        Return roomDal.GetData(docode, fdate, tdate, stat)
    End Function
    Public Function SaveData(ByVal stat As String, ByVal bkslno As String) As String
        Dim roomDal As New RoomAllotmentDAL
        Return roomDal.SaveData(stat, bkslno)
    End Function

End Class
