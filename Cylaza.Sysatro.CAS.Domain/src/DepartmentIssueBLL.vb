' Business layer for department issues: issue numbering, medicine, outlet and batch lookups,
' saving and deleting issues, and reading issue master and child rows. Every method creates its
' own DepartmentIssueDAL and passes its arguments straight through, so calls share no state.
' Saving is the only method that adds work: it stamps the master record with the current financial
' year before the DAL writes the master and detail list together.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports System.Data.SqlClient
Public Class DepartmentIssueBLL
    Public Function GenerateIssueNo(OuCode As String) As String
        Dim _DepartmentIssueDAL As New DepartmentIssueDAL
        Return _DepartmentIssueDAL.GenerateIssueNo(OuCode)
    End Function
    ''' <summary>
    ''' Optional arguments keep their defaults, False and empty strings, when the caller leaves them
    ''' out, and are forwarded as given.
    ''' </summary>
    Public Function GetMedicineListForDI(ByVal PharmCode As String, ByVal Searchval As String, Optional ByVal HideSaleItem As Boolean = False, Optional ByVal mhcode As String = "", Optional ByVal schcode As String = "") As DataTable
        Dim _DepartmentIssueDAL As New DepartmentIssueDAL
        Return _DepartmentIssueDAL.GetMedicineListForDI(PharmCode, Searchval, HideSaleItem, mhcode, schcode)
    End Function
    Public Function GetOutletsForDI(Optional ByVal Searchword As String = "", Optional ByVal file As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _DepartmentIssueDAL As New DepartmentIssueDAL
        Return _DepartmentIssueDAL.GetOutletsForDI(Searchword, file, MHCODE)
    End Function
    Public Function GeBatchDetailsForMedicine(ByVal MedCode As String, ByVal OuCode As String) As DataTable
        Dim _DepartmentIssueDAL As New DepartmentIssueDAL
        Return _DepartmentIssueDAL.GeBatchDetailsForMedicine(MedCode, OuCode)
    End Function
    ''' <summary>
    ''' The financial year comes from today's date, not from a date on the issue. CInt throws if
    ''' SettingsBLL returns a non-numeric string. Only the master DTO is stamped; the detail list is
    ''' passed on unchanged.
    ''' </summary>
    Public Function SaveDepatmentIssue(ByVal DepMastDto As DepartmentIssueDto, ByVal DepIssueDetDto As List(Of DepartmentIssueDto)) As Boolean
        Dim _DepartmentIssueDAL As New DepartmentIssueDAL
        Dim FinYear As String
        Dim objSettingsBLL As New SettingsBLL
        FinYear = objSettingsBLL.GetFinancialYear(Date.Now.Date)

        DepMastDto.IMC_FINYEAR = CInt(FinYear)
        Return _DepartmentIssueDAL.SaveDepatmentIssue(DepMastDto, DepIssueDetDto)
    End Function
    Public Function GetMasterData(ByVal OuCode As String, Optional ByVal ImNo As String = "") As DataTable
        Dim _DepartmentireturnDAL As New DepartmentIssueDAL
        Return _DepartmentireturnDAL.GetMasterData(OuCode, ImNo)
    End Function
    Public Function DeleteDepartmentIssue(ByVal DepMastDto As DepartmentIssueDto) As Boolean
        Dim _DepartmentIssueDAL As New DepartmentIssueDAL
        Return _DepartmentIssueDAL.DeleteDepartmentIssue(DepMastDto)
    End Function
    ''' <summary>
    ''' The request number is forwarded together with the issue number and outlet code to select the
    ''' child rows.
    ''' </summary>
    Public Function GetChildTableData(ByVal Imno As String, ByVal OuCode As String, ByVal ReqNo As String) As DataTable
        Dim _DepartmentIssueDAL As New DepartmentIssueDAL
        Return _DepartmentIssueDAL.GetChildTableData(Imno, OuCode, ReqNo)
    End Function
    ''' <summary>
    ''' CSSD variant of the batch lookup above, taking the same two arguments.
    ''' </summary>
    Public Function GeCSSDBatchDetailsForMedicine(ByVal MedCode As String, ByVal OuCode As String) As DataTable
        Dim _DepartmentIssueDAL As New DepartmentIssueDAL
        Return _DepartmentIssueDAL.GeCSSDBatchDetailsForMedicine(MedCode, OuCode)
    End Function
End Class
