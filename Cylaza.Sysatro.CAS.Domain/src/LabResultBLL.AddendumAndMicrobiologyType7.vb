' A thin business layer over LabResultDAL for radiology, addendum, microbiology and lab-result
' screens: each method creates its own new LabResultDAL and returns that call's result unchanged,
' so no state is shared between calls. Only GetRadiologyResultHtml does work of its own, adding a
' CSS class to plain div tags. Some wrappers also fix or default arguments before forwarding them.
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class LabResultBLL

''' <summary>
''' Replace matches literal text, so only bare "&lt;div&gt;" tags change. For example,
''' "&lt;div&gt;A&lt;/div&gt;&lt;div id='b'&gt;" becomes "&lt;div
''' class='selectdashBoard'&gt;A&lt;/div&gt;&lt;div id='b'&gt;". When textselectable is False, the
''' input is returned as is, including Nothing.
''' </summary>
Public Function GetRadiologyResultHtml(ByVal input As String, Optional ByVal textselectable As Boolean = False) As String

    Try

        If textselectable = True Then
            Dim selectabletext As String
            selectabletext = input.Replace("<div>", "<div class='selectdashBoard'>")
            Return selectabletext
        Else
            Return input
        End If
    Catch ex As Exception
        ' A Nothing input with textselectable True throws in Replace and lands here. The failure
        ' is passed to SaveTextToFile with the method name, message and source, and the caller
        ' gets an empty string instead of an exception.
        Dim obj As New AppSettings()
        obj.SaveTextToFile("LabResultBll : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
        Return ""
    End Try

End Function

Public Function GetSchemeForLab(ByVal lbCode As String) As String
    Dim obj As New LabResultDAL
    Return obj.GetSchemeForLab(lbCode)
End Function

Public Function GetGrowthDescription(ByVal GrowthDesc As String) As String
    Dim obj As New LabResultDAL
    Return obj.GetGrowthDescription(GrowthDesc)
End Function

''' <summary>
''' Searchval defaults to an empty string, and the DAL's second argument is always an empty string
''' here.
''' </summary>
Public Function GetMedicineCategory(Optional ByVal Searchval As String = "") As DataTable
    Dim lbDAL As New LabResultDAL
    Return lbDAL.GetMedicineCategory(Searchval, "")
End Function


''' <summary>
''' mc_code and mode default to empty strings and are passed through without checks.
''' </summary>
Public Function ReagentGetMedListWROutlet(sword As String, OutletCode As String, Optional ByVal mc_code As String = "", Optional ByVal mode As String = "") As DataTable

    Dim dal As New LabResultDAL()
    Return dal.ReagentGetMedListWROutlet(sword, OutletCode, mc_code, mode)
End Function
Public Function GetAddendumEntryData(Prgroup As String, LabOutLet As String, MH_Code As String, Optional ByVal _pdCode As String = "", Optional ByVal _PtCode As String = "", Optional ByVal _OpIp As String = "", Optional ByVal _Filter As String = "") As DataTable
    Dim dal As New LabResultDAL()

    Return dal.GetAddendumEntryData(Prgroup, LabOutLet, MH_Code, _pdCode, _PtCode, _OpIp, _Filter)
End Function
''' <summary>
''' The DAL's second argument is always an empty string. The Boolean is whatever the DAL returns.
''' </summary>
Public Function SaveaAddendumEntry(AddendumDto As Core.AddendumDTO) As Boolean
    Dim dal As New LabResultDAL()

    Return dal.SaveaAddendumEntry(AddendumDto, "")
End Function

Public Function GetAddendumResultEntry(bmcSlno As String, bmcCnt As String, pdCode As String, pdCodesub As String, Optional ByVal sFrom As String = "") As DataTable
    Dim dal As New LabResultDAL()

    Return dal.GetAddendumResultEntry(bmcSlno, bmcCnt, pdCode, pdCodesub, sFrom)
End Function
Public Function GetResultVerifiedUsername(ByVal checkeduscode As String) As String
    Dim dal As New LabResultDAL()
    Return dal.GetResultVerifiedUsername(checkeduscode)
End Function

Public Function GetComonRemarks(Optional ByVal cr_code As String = "") As DataTable

    Dim obj As New LabResultDAL
    Return obj.GetComonRemarks(cr_code)
End Function


Public Function GetMicroAgents(mType As String, Optional sWord As String = "") As DataTable

    Dim dal As New LabResultDAL
    Return dal.GetMicroAgents(mType, sWord)
End Function

Public Function GetSpecimenTypes(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "", Optional ByVal SMCode As String = "") As DataTable
    Dim dal As New LabResultDAL
    Return dal.GetSpecimenTypes(sWord, MhCode, SMCode)
End Function

Public Function GetType7HeaderDetailsForResultScreen(ByVal BillBookNo As String) As DataTable
    Dim dal As New LabResultDAL
    Return dal.GetType7HeaderDetailsForResultScreen(BillBookNo)
End Function
Public Function GetAddendumApprovedDocuser(BmcSlno As String, pdcode As String, sAecno As String) As DataTable

    Dim obj As New LabResultDAL
    Return obj.GetAddendumApprovedDocuser(BmcSlno, pdcode, sAecno)

End Function
''' <summary>
''' Both date defaults equal DateTime.MinValue, because a VB literal that holds only a time takes
''' the earliest date. The DAL receives them unchanged and decides what the value means.
''' </summary>
Public Function GetLabResultsBillDetails(ByVal PatientNo As String, Optional ByVal FromDate As DateTime = #12:00:00 AM#, Optional ByVal ToDate As DateTime = #12:00:00 AM#) As DataTable
    Dim obj As New LabResultDAL
    Return obj.GetLabResultsBillDetails(PatientNo, FromDate, ToDate)
End Function
Public Function GetCulture(Optional ByVal Searchval As String = "") As DataTable
    Dim lbDAL As New LabResultDAL
    Return lbDAL.GetCulture(Searchval)
End Function

Public Function GetIsolation(Optional ByVal Searchval As String = "") As DataTable
    Dim lbDAL As New LabResultDAL
    Return lbDAL.GetIsolation(Searchval)
End Function

''' <summary>
''' Unlike most lookups here, this returns a MicrobiologyResultMaster object instead of a DataTable.
''' The result is the one a later SaveMicrobiologyResultType7 call can take.
''' </summary>
Public Function GetExistingMicrobiologyResultType7(ByVal BillBookNo As String, ByVal BillNo As String, ByVal Test As String) As MicrobiologyResultMaster
    Dim lvDAL As New LabResultDAL
    Return lvDAL.GetExistingMicrobiologyResultType7(BillBookNo, BillNo, Test)
End Function

''' <summary>
''' CompleteResult and chkWBKey are "N" unless given. All five values go to the DAL as they are, and
''' its string result is returned unchanged.
''' </summary>
Public Function SaveMicrobiologyResultType7(ByVal _MicrobiologyParameters As MicrobiologyResultMaster, ByVal RequiredAction As String, ByVal CancelFurther As String, Optional ByVal CompleteResult As String = "N", Optional ByVal chkWBKey As String = "N") As String
    Dim dal As New LabResultDAL
    Return dal.SaveMicrobiologyResultType7(_MicrobiologyParameters, RequiredAction, CancelFurther, CompleteResult, chkWBKey)
End Function

''' <summary>
''' The whole list goes to the DAL in a single call, with no empty or Nothing check here.
''' </summary>
Public Function SaveOutsideSampleMarking(ByVal lbVerDToList As List(Of LabResultVerifyDTO)) As Boolean
    Dim dal As New LabResultDAL
    Return dal.SaveOutsideSampleMarking(lbVerDToList)
End Function

Public Function CheckLabResultVerifiedAndPrinted(ByVal bmcslno As String, ByVal pdSubCode As String) As String
    Dim dal As New LabResultDAL
    Return dal.CheckLabResultVerifiedAndPrinted(bmcslno, pdSubCode)
End Function

''' <summary>
''' GType defaults to "G", and BmcSlno and BmcCnt default to empty strings. All are forwarded in the
''' same order as this method's parameters.
''' </summary>
Public Function GetImmunologyNormValue(ByVal rslt As String, ByVal pdcode As String, Optional ByVal GType As String = "G", Optional ByVal BmcSlno As String = "", Optional ByVal BmcCnt As String = "") As DataTable
    Dim lvDaL As New LabResultDAL
    Return lvDaL.GetImmunologyNormValue(rslt, pdcode, GType, BmcSlno, BmcCnt)
End Function
End Class
