' Declares per-instance fields for the partial IPPrescriptionDAL class.
Imports System
Imports System.Data.SqlClient
Imports FentaVo.Sysatro.CAS.Core

Partial Public Class IPPrescriptionDAL

    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Each DAL instance creates its own helper.
    ''' </summary>
    Dim _genFun As ClassDbFunctions = New ClassDbFunctions()
End Class
