' Passes signature saving, signature lookup by doctor code, credential validation and password
' changes straight to SignatureDAL, creating a new data-layer object in each method and returning
' its result unchanged. ValidateUser returns a SignatureDto rather than a Boolean, so what a
' failed check yields is decided by the data layer.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class SignatureBLL
    Public Function SaveSignature(ByVal _SigDTO As SignatureDto) As Boolean
        Dim _objSigDAL As New SignatureDAL
        Return _objSigDAL.SaveSignature(_SigDTO)
    End Function

    Public Function GetDoctorSignature(ByVal docode As String) As DataTable
        Dim _objSigDAL As New SignatureDAL
        Return _objSigDAL.GetDoctorSignature(docode)
    End Function

    Public Function ValidateUser(ByVal docode As String, ByVal Password As String) As SignatureDto
        Dim _objSigDAL As New SignatureDAL
        Return _objSigDAL.ValidateUser(docode, Password)
    End Function

    Public Function ChangePassword(ByVal _SigDTO As SignatureDto) As Boolean
        Dim _objSigDAL As New SignatureDAL
        Return _objSigDAL.ChangePassword(_SigDTO)
    End Function

End Class
