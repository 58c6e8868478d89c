Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' Patient allergies. Each call builds its own AllergiesDAL and returns its result unchanged.
''' </summary>
Public Class AllergiesBLL
    Public Function RetrieveAsDt(ByVal PatientNo As String, Optional ByVal nRows As Integer = 10, Optional ByVal AllergyType As String = "D") As DataTable
        Dim _AllergiesDAL As New AllergiesDAL
        Return _AllergiesDAL.Retrieve(PatientNo, nRows, AllergyType)
    End Function
End Class
