' Loads the stored license record for a server, decrypts it using the server ID and parses the
' result into an AppLicenseDto, and every rejection path and any caught exception leave IsValid
' False.
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Public Class AppLicenseBLL

    Public Function GetLicenseInfo(ByVal ServerUID As String) As AppLicenseDto
        Dim appLicenseDAL As New SqlDataLayer.AppLicenseDAL
        Dim dt As New DataTable, GenFun As New SqlDataLayer.ClassDbFunctions
        Dim pAppLicDTO As New AppLicenseDto, strData As String = ""
        Dim datValue() As String
        Try
            dt = appLicenseDAL.GetLicenseInfo(ServerUID)
            For Each dr As DataRow In dt.Select()
                ' Only the last row's decrypted text survives the loop, and with no rows strData
                ' stays empty and fails the length check.
                strData = GenFun.GetDecriptData(dr(0), ServerUID)
            Next
            If Len(strData) > 10 Then
                If Left(strData, 7).ToUpper = "SYSATRO" Then
                    ' After the "SYSATRO" marker in field 0, the fields are company, start date,
                    ' end date, mode flag and modules, in that order.
                    datValue = strData.Split("|")
                    If datValue.Count > 4 Then
                        pAppLicDTO.CompanyInfo = datValue(1)
                        GenFun.ConvertToDate(datValue(2), pAppLicDTO.LicenseStartDate, "dd/MM/yyyy")
                        GenFun.ConvertToDate(datValue(3), pAppLicDTO.LicenseEndDate, "dd/MM/yyyy")
                        ' Only the exact text "DEMO" turns demo mode on.
                        pAppLicDTO.DemoMode = IIf(datValue(4) = "DEMO", True, False)
                        pAppLicDTO.Modules = datValue(5)

                        ' An end date equal to today still counts as valid; only earlier dates
                        ' expire.
                        If pAppLicDTO.LicenseEndDate < Date.Today Then
                            pAppLicDTO.IsValid = False
                        Else
                            pAppLicDTO.IsValid = True
                        End If
                    Else
                        pAppLicDTO.IsValid = False
                    End If

                Else
                    pAppLicDTO.IsValid = False
                End If
            Else
                pAppLicDTO.IsValid = False
            End If


        Catch ex As Exception
            pAppLicDTO.IsValid = False
        End Try
        Return pAppLicDTO
    End Function

End Class
