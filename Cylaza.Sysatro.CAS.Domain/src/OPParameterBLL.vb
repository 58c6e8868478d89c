' Fetches the OP parameter table from OPParameterDAL and returns it unchanged.
Imports Cylaza.Sysatro.CAS.Core
Public Class OPParameterBLL
    Public Function RetrieveAsDt() As DataTable
        Dim dal As New Cylaza.Sysatro.CAS.SqlDataLayer.OPParameterDAL()
        Return dal.GetOPParameterAsDt()
    End Function

End Class
