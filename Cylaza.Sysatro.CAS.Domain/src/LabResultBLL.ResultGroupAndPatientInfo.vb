' Forwards lab-result, attachment and patient-file requests to a new LabResultDAL and returns its
' DataTable or Boolean unchanged, and builds HTML fragments for result listings and a patient
' header block. Each wrapper creates its own LabResultDAL, so calls share no state and can be made
' in any order. Categorize returns the heading markup for one result row according to a sort mode,
' and generateOPPatientInfo reads patient and admission data to build a four-column table. Both
' HTML builders log any exception through AppSettings.SaveTextToFile and return Nothing instead of
' rethrowing.
Imports System.Delegate
Imports System.Net
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Partial Public Class LabResultBLL
    ''' <summary>
    ''' Like the wrappers below, this creates a DAL for the single call and passes the arguments
    ''' through untouched; the data access and any filtering happen in LabResultDAL.
    ''' </summary>
    Public Function GetPatientFileCategory(ByVal Type As String) As DataTable
        Dim PFCAT_DAL As LabResultDAL = New LabResultDAL
        Return PFCAT_DAL.GetPatientFileCategory(Type)
    End Function

    ''' <summary>
    ''' The Boolean comes straight from the DAL; this layer adds no validation or retry of its own.
    ''' </summary>
    Public Function UpdateFileToPatientFiles(ByVal LbAttachemntsDTO As LabAttachmentsDTO) As Boolean
        Return New LabResultDAL().UpdateFileToPatientFiles(LbAttachemntsDTO)
    End Function
    Public Function GetOutsideAttachedFile(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal PdCode As String, ByVal PdCodeSub As String, ByVal sPhySlno As String) As DataTable
        Return New LabResultDAL().GetOutsideAttachedFile(BmcSlno, BmcCnt, PdCode, PdCodeSub, sPhySlno)
    End Function
    Public Function GetProcedureremarks(ByVal bmcslno As String, ByVal ptid As String, ByVal pdcode As String) As DataTable
        Dim dal As LabResultDAL = New LabResultDAL
        Return dal.GetProcedureremarks(bmcslno, ptid, pdcode)
    End Function
    Public Function CancelResultChecking(ByVal LRVDto As LabResultVerifyDTO) As Boolean

        Dim dal As LabResultDAL = New LabResultDAL
        Return dal.CancelResultChecking(LRVDto)

    End Function
    ''' <summary>
    ''' bmc_slno and ptno default to empty strings, and those empty strings are what the DAL
    ''' receives when the caller omits them.
    ''' </summary>
    Public Function Selecttestresult(ByVal smc_slno As String, Optional ByVal bmc_slno As String = "", Optional ByVal ptno As String = "") As DataTable
        Dim dal As LabResultDAL = New LabResultDAL

        Return dal.Selecttestresult(smc_slno, bmc_slno, ptno)
    End Function

    Public Function GetResultReadyLabRad(ByVal PTNO As String) As DataTable
        Dim dal As LabResultDAL = New LabResultDAL
        Return dal.GetResultReadyLabRad(PTNO)

    End Function

    Public Function GetLastLabResultDetl(ByVal PTNO As String) As DataTable
        Dim dal As LabResultDAL = New LabResultDAL
        Return dal.GetLastLabResultDetl(PTNO)
    End Function

    Public Function DeleteFileFromPatientFiles(ByVal sPhySlno As String, ByVal HidPfid As String) As Boolean

        Return New LabResultDAL().DeleteFileFromPatientFiles(sPhySlno, HidPfid)
    End Function

    Public Function GetDocNameForBill(ByVal BmcSlno As String) As DataTable
        Return New LabResultDAL().GetDocNameForBill(BmcSlno)
    End Function
    Public Function LoadPanicNormVal(ByVal PdCode As String, ByVal selVal As String) As DataTable
        Return New LabResultDAL().LoadPanicNormVal(PdCode, selVal)
    End Function

    Public Function GetMultiHospParameters(ByVal MhCode As String) As DataTable
        Return New LabResultDAL().GetMultiHospParameters(MhCode)
    End Function

    ''' <summary>
    ''' When the caller omits showantibiotic, the DAL receives the character 'N'.
    ''' </summary>
    Public Function GetAntiBioticsPrintModified(ByVal MrcSlno As String, Optional ByVal showantibiotic As Char = "N"c) As DataTable
        Return New LabResultDAL().GetAntiBioticsPrintModified(MrcSlno, showantibiotic)
    End Function
    ''' <summary>
    ''' An omitted Date is Nothing, which for the Date value type is its default (1/1/0001), not a
    ''' null; the DAL receives that value. sSort defaults to "D".
    ''' </summary>
    Public Function GetLabResultGroup(ByVal sPtno As String, Optional ByVal dFromDate As Date = Nothing, Optional ByVal dTodate As Date = Nothing, Optional ByVal sSort As String = "D") As DataTable
        Return New LabResultDAL().GetLabResultGroup(sPtno, dFromDate, dTodate, sSort)
    End Function
    Public Function GetRadiologyResultGroup(ByVal sPtno As String, Optional ByVal dFromDate As Date = Nothing, Optional ByVal dTodate As Date = Nothing) As DataTable
        Return New LabResultDAL().GetRadiologyResultGroup(sPtno, dFromDate, dTodate)
    End Function


    ''' <summary>
    ''' Returns one HTML fragment per result row, or an empty string when SortMode is not "G", "P"
    ''' or "D". The caller supplies prevGoup from the previous row so that repeated headings can be
    ''' suppressed.
    ''' </summary>
    Private Function Categorize(ByVal prevGoup As String, ByVal newGoup As String, ByVal PGDesc As String, ByVal dDate As Date, ByVal PDDesc As String, Optional ByVal SortMode As String = "D") As String
        Dim Cell As String = ""
        Dim cfunc As New ClassDbFunctions

        Try
            ' "G" mode always emits the description, if any, followed by the date header, so every
            ' row repeats its date.
            If SortMode = "G" Then
                If PDDesc <> "" Then
                    Cell &= "<div class='Items'>" & PDDesc & "</div><br />"
                End If
                Cell &= "<div class='ReportHeader'>" & cfunc.GetDateString(dDate, "dd/MM/yyyy") & "</div><br />"
            ElseIf SortMode = "P" Then
                ' "P" mode prints the description only when the group key changes; the date header
                ' is still emitted for every row.
                If prevGoup <> newGoup Then
                    If PDDesc <> "" Then
                        Cell &= "<div class='SubText'>" & PDDesc & "</div><br />"
                    End If
                End If
                Cell &= "<div class='ReportHeader'>" & cfunc.GetDateString(dDate, "dd/MM/yyyy") & "</div><br />"
            ElseIf SortMode = "D" Then

                ' In "D" mode, prevGoup is compared with dDate formatted as dd/MM/yyyy, so the
                ' caller must pass the previous row's date in that exact format. If two rows fall
                ' on the same day, the second gets no date subheading.
                If prevGoup <> cfunc.GetDateString(dDate, "dd/MM/yyyy") Then
                    Cell &= "<div class='SubText'>" & cfunc.GetDateString(dDate, "dd/MM/yyyy") & "</div><br />"
                End If
                If PDDesc <> "" Then
                    Cell &= "<div class='Items'>" & PDDesc & "</div><br />"
                End If
            End If
            Return Cell
        Catch ex As Exception
            ' The log entry records the method name, exception message and source. Callers receive
            ' Nothing rather than an empty string, so they must check for both.
            Dim sysSett As New AppSettings
            sysSett.SaveTextToFile("LabResultBll : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source & "", Nothing, "", "")
            Return Nothing
        End Try
    End Function

#Region "Patient Information Generation with IP Basic Data"

    ''' <summary>
    ''' Builds the patient header table from the patient master row and the patient's first
    ''' admission. It returns an empty string when no patient matches _PtNo.
    ''' </summary>
    Public Function generateOPPatientInfo(Optional ByVal _PtNo As String = "", Optional ByVal _IpNo As String = "") As String
        Dim dbAccess As New InPatientBLL

        Dim PtInfoTB As New DataTable
        Dim PatAdmTB As New DataTable
        Dim strHTMl As String = ""
        Dim cfunc As New ClassDbFunctions
        Dim dtAdmInfo As DataTable = New DataTable
        Dim Consultant As String = ""
        Dim dtDoctor As New DataTable
        Try
            strHTMl = ""
            Dim OpBLL As New PatientBLL
            ' Single quotes in the patient number are doubled so that the value stays inside the
            ' quoted literal of the PT_NO filter expression.
            PtInfoTB = OpBLL.GetPatientList("PT_NO='" & Replace(_PtNo, "'", "''") & "'")
            If PtInfoTB.Rows.Count > 0 Then

                strHTMl &= "<table width='100%' class='CommonTable  TableData' style='margin-top:10px'>"
                strHTMl &= "<tbody><tr>"
                strHTMl &= "<td bgcolor='#F5F5F5' class='style1'>Patient ID</td>"
                strHTMl &= "<td class='PatientDetails'><strong>" & WebUtility.HtmlEncode(_PtNo) & "</strong></td>"

                strHTMl &= "<td bgcolor='#F5F5F5'>Gender / Age</td>"

                ' A cell is filled only when both sex and age are non-null. Any sex code other
                ' than "M" is displayed as "F".
                If Not IsDBNull(PtInfoTB.Rows(0).Item("PTC_SEX")) And Not IsDBNull(PtInfoTB.Rows(0).Item("PtAge")) Then
                    strHTMl &= "<td class='PatientDetails'><strong> " & WebUtility.HtmlEncode(PtInfoTB.Rows(0).Item("PtAge").ToString) & "/" & IIf(PtInfoTB.Rows(0).Item("PTC_SEX") = "M", "M", "F") & "</strong></td>"
                Else
                    strHTMl &= "<td><strong></strong></td>"
                End If
                strHTMl &= "</tr>"

                strHTMl &= "<tr>"
                strHTMl &= "<td width='10%' bgcolor='#F5F5F5'>Patient Name</td>"

                If Not IsDBNull(PtInfoTB.Rows(0).Item("PTC_PTNAME")) Then
                    ' The salutation is concatenated directly before the name, which is converted
                    ' to proper case before encoding.
                    strHTMl &= "<td width='37%' class='PatientDetails'><strong>" & WebUtility.HtmlEncode(Convert.ToString(PtInfoTB.Rows(0).Item("Salutation"))) & WebUtility.HtmlEncode(StrConv(PtInfoTB.Rows(0).Item("PTC_PTNAME").ToString(), VbStrConv.ProperCase)) & "</strong></td>"
                Else
                    strHTMl &= "<td width='37%'><strong></strong></td>"
                End If

                strHTMl &= "<td bgcolor='#F5F5F5'>DOB</td>"
                If Not IsDBNull(PtInfoTB.Rows(0).Item("PTD_DOB")) Then
                    ' The DOB value is converted to text first and then reformatted as dd/MM/yyyy
                    ' by GetDateString.
                    strHTMl &= " <td class='PatientDetails'><strong>" & cfunc.GetDateString(PtInfoTB.Rows(0).Item("PTD_DOB").ToString, "dd/MM/yyyy") & "</strong></td>"
                Else
                    strHTMl &= " <td><strong></strong></td>"
                End If
                strHTMl &= "</tr>"

                strHTMl &= " <tr>"
                strHTMl &= "<td bgcolor='#F5F5F5' class='style1'>Address</td>"
                If Not IsDBNull(PtInfoTB.Rows(0).Item("PTC_LOADD1")) Then
                    strHTMl &= " <td class='PatientDetails'><strong>" & WebUtility.HtmlEncode(Convert.ToString(PtInfoTB.Rows(0).Item("PTC_LOADD1"))) & "</strong></td>"
                Else
                    strHTMl &= " <td><strong></strong></td>"
                End If
                If Not IsDBNull(PtInfoTB.Rows(0).Item("PTC_LOADD2")) Then

                    strHTMl &= "<td class='PatientDetails'><strong>" & WebUtility.HtmlEncode(Convert.ToString(PtInfoTB.Rows(0).Item("PTC_LOADD2"))) & IIf(Convert.ToString(PtInfoTB.Rows(0).Item("PTC_LOADD3")) = "", "", ",<br />" & WebUtility.HtmlEncode(Convert.ToString(PtInfoTB.Rows(0).Item("PTC_LOADD3"))) & "") & "</strong></td>"
                Else

                    strHTMl &= "<td><strong></strong></td>"


                End If

                ' Only the first row of the admission list is used. Its IP_NO drives the inpatient
                ' lookup that supplies the admit date, bed and second address cell.
                PatAdmTB = dbAccess.GetPatientAdmissonsList(_PtNo)
                Dim sAdmDate As String = ""
                Dim sBedno As String = ""
                ' With no admission or no inpatient info, no second address cell is written and
                ' the admit-date and bed cells below stay empty.
                If Not PatAdmTB Is Nothing AndAlso PatAdmTB.Rows.Count > 0 Then
                    dtAdmInfo = dbAccess.GetInPatientInfo(PatAdmTB.Rows(0)("IP_NO").ToString)
                    If dtAdmInfo IsNot Nothing AndAlso dtAdmInfo.Rows.Count > 0 Then
                        If Not IsDBNull(dtAdmInfo.Rows(0)("AdmitDate")) Then
                            ' The admit date includes the time in 12-hour form with AM/PM, unlike
                            ' the date-only DOB.
                            sAdmDate = cfunc.GetDateString(dtAdmInfo.Rows(0)("AdmitDate"), "dd/MM/yyyy hh:mm:ss tt")
                        End If
                        If Not IsDBNull(dtAdmInfo.Rows(0)("BedNo")) Then
                            ' Assigning the field to a String converts it implicitly, which
                            ' depends on late binding being allowed.
                            sBedno = dtAdmInfo.Rows(0)("BedNo")
                        End If
                        If Not IsDBNull(dtAdmInfo.Rows(0)("address2")) Then
                            strHTMl &= "<td class='PatientDetails'><strong>" & WebUtility.HtmlEncode(Convert.ToString(dtAdmInfo.Rows(0)("address2"))) & IIf(Convert.ToString(dtAdmInfo.Rows(0)("address3")) = "", "", ",<br />" & WebUtility.HtmlEncode(Convert.ToString(dtAdmInfo.Rows(0)("address3"))) & "") & "</strong></td>"
                        Else
                            strHTMl &= "<td><strong></strong></td>"
                        End If
                    End If

                End If
                strHTMl &= "</tr>"

                strHTMl &= " <tr>"
                strHTMl &= "<td bgcolor='#F5F5F5'>Admit Date</td>"
                strHTMl &= "<td class='PatientDetails'><strong>" & WebUtility.HtmlEncode(sAdmDate) & "</strong></td>"
                strHTMl &= "<td bgcolor='#F5F5F5'>Bed</td>"
                strHTMl &= " <td class='PatientDetails'><strong>" & WebUtility.HtmlEncode(sBedno) & "</strong></td>"
                strHTMl &= "</tr>"

                ' The patient list is fetched again with the same filter, and this result replaces
                ' the admission table in PatAdmTB. Row 0 exists here because the earlier lookup
                ' already returned at least one row.
                PatAdmTB = OpBLL.GetPatientList("PT_NO='" & Replace(_PtNo, "'", "''") & "'")
                strHTMl &= "<tr>"
                strHTMl &= "<td bgcolor='#F5F5F5'>Region</td>"
                ' Convert.ToString renders a null REGION as an empty cell instead of raising an
                ' error.
                strHTMl &= "<td class='PatientDetails'><strong>" & WebUtility.HtmlEncode(Convert.ToString(PatAdmTB.Rows(0).Item("REGION"))) & "</strong></td>"
                strHTMl &= "<td bgcolor='#F5F5F5'></td>"
                strHTMl &= "<td><strong></strong></td>"
                strHTMl &= "</tr>"
                strHTMl &= "</tr> </tbody></table>"
            End If
            Return strHTMl

        Catch ex As Exception
            ' Same logging as in Categorize. An error in any lookup discards the partly built HTML
            ' and returns Nothing.
            Dim sysSett As New AppSettings
            sysSett.SaveTextToFile("LabResultBll : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source & "", Nothing, "", "")
            Return Nothing
        End Try

    End Function

#End Region
End Class
