' Exposes patient-visit operations as thin pass-through methods. Each method builds its own
' CeedDAL, hands every argument to the data-layer method of the same name, and returns that result
' unchanged. The class has no fields, so calls share no state here and need no particular order.
' Most methods take the same ptNo, VisitNo and DoCode trio and forward it in that order.
Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class CeedBLL

    ''' <summary>
    ''' The string is produced entirely by CeedDAL from the visit keys and the CeedDto list. This
    ''' wrapper adds no check, so the list reaches the data layer exactly as the caller passed it.
    ''' </summary>
    Public Function Generate_CeedXML(ByVal ptNo As String, _
                                    ByVal VisitNo As String, _
                                    ByVal DoCode As String, _
                                     ByVal _CeedDTOInv As List(Of CeedDto)) As String
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.Generate_CeedXML(ptNo, VisitNo, DoCode, _CeedDTOInv)
    End Function
    Public Function SaveCEEDLog(ByVal _opConsultDto As OpConsultDto, ByVal msg As String) As Boolean
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.SaveCEEDLog(_opConsultDto, msg)
    End Function

    ''' <summary>
    ''' visitNo is optional and defaults to an empty string, which is forwarded as is. It comes last
    ''' here and in the data-layer call, after doCode, so positional callers must supply the doctor
    ''' code before the visit number.
    ''' </summary>
    Public Function LoadResponse(ByVal ptno As String, ByVal doCode As String, Optional ByVal visitNo As String = "") As DataTable
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.LoadResponse(ptno, doCode, visitNo)
    End Function

    Public Function Generate_AWMEREMedXML(ByVal ptNo As String, _
                                    ByVal VisitNo As String, _
                                    ByVal DoCode As String, _
                                    ByVal _CeedDTOInv As List(Of CeedDto)) As String
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.Generate_AWMEREMedXML(ptNo, VisitNo, DoCode, _CeedDTOInv)
    End Function
    ''' <summary>
    ''' The String array from CeedDAL is returned without copying or checking, so its length and
    ''' contents depend entirely on the data layer.
    ''' </summary>
    Public Function Generate_Icds(ByVal ptNo As String, _
                                  ByVal VisitNo As String, _
                                  ByVal DoCode As String) As String()
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.Generate_Icds(ptNo, VisitNo, DoCode)
    End Function
    Public Function Generate_Drug(ByVal ptNo As String, _
                                  ByVal VisitNo As String, _
                                  ByVal DoCode As String) As String()
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.Generate_Drug(ptNo, VisitNo, DoCode)
    End Function
    Public Function LoadSuggestedDiagnosis(ByVal StrICD As String) As DataTable
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.LoadSuggestedDiagnosis(StrICD)
    End Function
    Public Function LoadSuggestedCPT(ByVal StrCPT As String) As DataTable
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.LoadSuggestedCPT(StrCPT)
    End Function
    ''' <summary>
    ''' _opConsultDto, eAuthId and FileName are ByRef, so the caller's variables receive anything
    ''' written to these parameters, including by CeedDAL if it also takes them ByRef. eAuthCancel
    ''' and bCancel are separate flags, and both default to False. Procedure and ProcFile default to
    ''' Nothing, so a caller that omits them hands Nothing arrays on.
    ''' </summary>
    Public Function Generate_eAuthorization(ByVal ptNo As String,
                                 ByVal VisitNo As String,
                                 ByVal DoCode As String,
                                 ByVal _CeedDTOInv As List(Of CeedDto),
                                 ByRef _opConsultDto As OpConsultDto,
                                 ByVal _HospitalDto As HospitalDto, Optional ByVal eAuthCancel As Boolean = False,
                                 Optional ByVal sEnvironment As String = "",
                                 Optional ByRef eAuthId As String = "",
                                 Optional ByRef FileName As String = "", Optional ByVal Proc_Folder As String = "", Optional ByVal Procedure As String() = Nothing, Optional ByVal ProcFile As String() = Nothing, Optional ByVal Remarks As String = "", Optional ByVal bCancel As Boolean = False) As String
        Dim _CeedDAL As New SqlDataLayer.CeedDAL
        Return _CeedDAL.Generate_eAuthorization(ptNo, VisitNo, DoCode, _CeedDTOInv, _opConsultDto, _HospitalDto, eAuthCancel, sEnvironment, eAuthId, FileName, Proc_Folder, Procedure, ProcFile, Remarks, bCancel)
    End Function

End Class
