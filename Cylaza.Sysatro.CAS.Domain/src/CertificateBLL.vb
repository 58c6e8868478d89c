' Routes certificate load, save, log lookup and delete requests straight to a CertificateDAL
' created inside each method. No connection or state outlives a single call.
Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class CertificateBLL
    Public Function LoadCertificate(ByVal CertificateId As String) As DataTable
        Dim _cDAL As New CertificateDAL
        Dim _dtCertificateDetails As New DataTable
        _dtCertificateDetails = _cDAL.LoadCertificate(CertificateId)
        Return _dtCertificateDetails
    End Function
    ''' <summary>
    ''' The certificate and template DTOs are handed over together, and CertificateDAL's Integer
    ''' result is returned as is.
    ''' </summary>
    Public Function SaveCertificate(ByVal _certificateDto As CertificateDto, ByVal _TemplatetDto As TemplateDto) As Integer
        Dim _CertificateDAL As New CertificateDAL
        Return _CertificateDAL.SaveCertificate(_certificateDto, _TemplatetDto)
    End Function
    ''' <summary>
    ''' The id filters default to empty strings. The date filters default to Nothing, which for
    ''' DateTime means DateTime.MinValue. All five values are passed on unchanged.
    ''' </summary>
    Public Function GetCertificateLog(ByVal _PtNo As String, Optional ByVal _CertifId As String = "", Optional ByVal _LogId As String = "", Optional ByVal _FromDate As DateTime = Nothing, Optional ByVal _ToDate As DateTime = Nothing) As DataTable
        Dim _CertificateDAL As New CertificateDAL
        Return _CertificateDAL.GetCertificateLog(_PtNo, _CertifId, _LogId, _FromDate, _ToDate)
    End Function

    Public Function DeleteCertificate(ByVal _certificateDto As CertificateDto) As Boolean
        Dim _CertificateDAL As New CertificateDAL
        Return _CertificateDAL.DeleteCertificate(_certificateDto)
    End Function
End Class
