' Builds an HTML fragment that summarises an inpatient's nurse assessments for display. Each
' assessment row returned for the patient, admission and entry date becomes a header bar with its
' entry time and author. It may also get a pain-score block, with a scale image and a marker
' checkbox, and a table of detailed pain entries. The CareDesk settings for the hospital code
' decide which scale image and which marker offsets are used. The detail rows for each assessment
' are fetched separately by its serial and count. When no assessments come back, a single "no
' assessment summary" banner is returned; any exception is logged and the method then returns
' Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.Security
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class CareDeskBLL

    ''' <summary>
    ''' sEntryDate defaults to Nothing, which for a DateTime is DateTime.MinValue. Callers that
    ''' leave it out therefore rely on how the date conversion and the nurse-station lookup treat
    ''' that value.
    ''' </summary>
    Public Function LoadIPAssessmentSummary(PtNo As String, IpNo As String, Mhcode As String, Optional sEntryDate As DateTime = Nothing) As String
        Dim objCareDeskBLL As New CareDeskBLL
        Dim objNurseAssement As New System.Data.DataTable
        Dim physcatitudeDetails As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim objHospitalSettingsDto As New HospitalSettingsDto
        Dim objSettingsBLL As New SettingsBLL
        Dim objVitalsBLL As New VitalsBLL
        Dim dtHospDetl As New System.Data.DataTable
        Dim DtpoolDetails As New Data.DataTable
        Dim objHospital As New HospitalBLL
        Dim BOCriteria As New Criteria
        Dim sAssessmentsummary As String = ""
        Dim objPatientBLL As New PatientBLL
        Dim dtpatientdtls As New System.Data.DataTable
        Dim objNurseStationBLL As New NurseStationBLL
        Dim objCareDeskSettingDto As New CareDeskSettingsDto
        Dim objCareDeskSettingsBLL As New CareDeskSettingsBLL
        Dim sFilter As String = ""
        Dim ObjFunctions As New SqlDataLayer.ClassDbFunctions
        Dim dtDatetime As DateTime
        Dim sHTMLContent As String
        Dim sPainTable As String = String.Empty
        Dim dt As DataTable
        Dim sTemp As System.Text.StringBuilder
        Dim dtIPPainAssessments As DataTable
        Dim i As Integer
        Dim objImmunizationBL As ImmunizationBLL
        Dim sCat As String
        Dim sType As String
        Dim SectionCount As Integer
        Dim j As Integer
        Dim goFunctions As AppSettings


        Try
            sb.Clear()
            objNurseAssement.Clear()
            objImmunizationBL = New ImmunizationBLL
            dt = New DataTable
            SectionCount = 1
            i = 0
            sTemp = New System.Text.StringBuilder
            sCat = ""
            sType = ""
            ' dtDatetime gets no other assignment, so the filter date used below is whatever
            ' ConvertToDate leaves in it after applying the dd/MM/yyyy pattern.
            ObjFunctions.ConvertToDate(sEntryDate, dtDatetime, "dd/MM/yyyy")
            ' The two empty strings are forwarded as they are. The returned rows must carry
            ' IPD_ENTDATE, USC_NAME, Ipc_Pain, ipn_PainSCore, IPN_SLNO and IPN_CNT, because the
            ' loop reads each of these by name.
            objNurseAssement = objNurseStationBLL.GetNurseAssessments(PtNo, IpNo, "", "", dtDatetime)
            sb.Clear()

            If objNurseAssement.Rows.Count > 0 Then

                ' Each assessment emits its blocks in a fixed order: header bar, then pain-score
                ' block, then pain-detail table. The blocks are appended one after another with no
                ' wrapper around each assessment.
                For j = 0 To objNurseAssement.Rows.Count - 1

                    sb.AppendLine("<div class='TSDashBoard SixtyPerW W98' style='overflow:hidden;'>")
                    sb.AppendLine("<div class='W90 FLM10' style=' width:100%;'>")
                    sb.AppendLine("<table style='width:100%;' cellspacing='0' cellpadding='0' border='0'>")
                    ' The entry date is formatted on a 12-hour clock with AM/PM. The author name
                    ' is HTML-encoded because it is stored text placed into markup.
                    sb.AppendLine("<tr><td style='background-color:#317589; padding:3px; color:#fff; font-weight:bold; border-bottom:1px solid #317589;' colspan='2'>" & ObjFunctions.GetDateString(objNurseAssement.Rows(j).Item("IPD_ENTDATE"), "dd/MM/yyyy hh:mm:ss tt") & "<span style='float:right'>Entered By: " & HttpUtility.HtmlEncode(objNurseAssement.Rows(j).Item("USC_NAME").ToString()) & "</span></td></tr>")
                    sb.AppendLine("</table>")
                    sb.AppendLine("</div>")
                    sb.AppendLine("</div>")
                    ' sPainTable is reset for each assessment so that rows built for the previous
                    ' assessment cannot appear in this one's pain block.
                    sPainTable = String.Empty
                    ' Only exactly "Y" or "N" produce the yes/no row. Any other value, including
                    ' DBNull (whose ToString is an empty string), adds nothing.
                    If (objNurseAssement.Rows(j).Item("Ipc_Pain").ToString = "Y") Then
                        sPainTable = sPainTable & "<tr><td colspan='2' style='color:Black;'>Patient expresses or exhibits presence of pain &nbsp&nbsp:<b>Yes</b></td></tr>"
                    ElseIf (objNurseAssement.Rows(j).Item("Ipc_Pain").ToString = "N") Then
                        sPainTable = sPainTable & "<tr><td colspan='2' style='color:Black;'>Patient expresses or exhibits presence of pain &nbsp&nbsp:<b>No</b></td></tr>"
                    Else
                        sPainTable = sPainTable & ""
                    End If
                    ' The score block appears only when a score is present. The hospital's
                    ' CareDesk settings are fetched again for every row that has a score, and they
                    ' decide the scale.
                    If (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString <> "") Then
                        objCareDeskSettingDto = objCareDeskSettingsBLL.GetCareDeskSettings(Mhcode)
                        sPainTable = sPainTable & "<tr><td class='paindet'>Pain Score:  " & HttpUtility.HtmlEncode(objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString()) & "</td><td></td></tr>"
                        ' PAINSCALE "W" selects PainScore.jpg and any other value selects
                        ' UPainScore.jpg. The marker offsets below are tuned to whichever image is
                        ' chosen, so changing an image means re-measuring them.
                        sPainTable = sPainTable & "<tr><td colspan='2'><div align='centre'><img id='imgpainlevels'src=" & IIf(objCareDeskSettingDto.PAINSCALE = "W", "../img/PainScore.jpg", "../img/UPainScore.jpg") & " width=90%' /></div></td></tr>"
                        ' On the "W" scale only the even scores 0 to 10 get a marker, and it moves
                        ' about 15% for every two points; for example, a score of 4 sits at 36%.
                        ' Odd or out-of-range scores still show the score text and image but no
                        ' checkbox.
                        If objCareDeskSettingDto.PAINSCALE = "W" Then
                            If (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "0") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:6%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "2") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:21%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "4") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:36%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "6") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:51%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "8") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:66%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "10") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:80%' disabled /></td></tr>"
                            End If
                        Else
                            ' The other scale marks every whole score from 0 to 10, roughly 6%
                            ' apart starting at 19%: a score of 4 lands at 44% and a score of 10
                            ' at 81%. Text such as "4.5" or " 4" matches no branch, so the marker
                            ' is left out.
                            If (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "0") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:19%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "1") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:25%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "2") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:31%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "3") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:37%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "4") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:44%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "5") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:50%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "6") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:56%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "7") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:63%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "8") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:69%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "9") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:75%' disabled /></td></tr>"
                            ElseIf (objNurseAssement.Rows(j).Item("ipn_PainSCore").ToString = "10") Then
                                sPainTable = sPainTable & "<tr><td colspan='2'><input type='checkbox' checked='checked' style='margin-left:81%' disabled /></td></tr>"
                            End If
                        End If
                    End If
                    ' The pain block is written only if at least one row was built. An assessment
                    ' with neither a Y/N flag nor a score therefore shows only its header bar.
                    If sPainTable <> String.Empty Then
                        sb.AppendLine("<div style='padding:5px;' class='TSDashBoard SixtyPerW W98'>")
                        sb.AppendLine("<div class='FLM10'>")

                        sb.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                        sb.AppendLine("<tr><td style='height: 4px;font-size: 12px;background-color: rgb(14, 152, 218);color: white;width: auto;padding: 4px;padding-bottom:16px;margin-top: 5px;border-radius: 0px 10px 10px 0px;-webkit-border-radius: 0px 10px 10px 0px;-moz-border-radius: 0px 10px 10px 0px;-o-border-radius: 0px 10px 10px 0px;display: inline-block;z-index: 100;'>Pain Assessment</td></tr>")
                        sb.AppendLine("<tr><td><table>" & sPainTable & "</table></td></tr>")
                        sb.AppendLine("</table>")
                        sb.AppendLine("</div>")
                        sb.AppendLine("</div>")
                    End If


                    ' Detailed pain entries are looked up by this assessment's IPN_SLNO and
                    ' IPN_CNT, and the third argument is always passed empty here.
                    dtIPPainAssessments = objNurseStationBLL.GetIPPainAssessments(objNurseAssement.Rows(j).Item("IPN_SLNO").ToString(), objNurseAssement.Rows(j).Item("IPN_CNT").ToString(), "")

                    If (dtIPPainAssessments.Rows.Count > 0) Then

                        Dim strHTML As Text.StringBuilder = New System.Text.StringBuilder()
                        ' Reusing sPainTable needs this reset; without it the score rows above
                        ' would be spliced into the detail table.
                        sPainTable = String.Empty

                        For iV = 0 To dtIPPainAssessments.Rows.Count - 1

                            ' Serial numbers are shown 1-based, so the first detail row displays
                            ' 1.
                            sPainTable = sPainTable & "<tr><td class='TableData' >" & iV + 1 & " </td>"
                            ' A DBNull date gives an empty cell, and a present date is written
                            ' through its default string conversion without reformatting.
                            If Not IsDBNull(dtIPPainAssessments.Rows(iV).Item("IPD_EDDATE")) Then
                                sPainTable = sPainTable & "<td class='TableData' >" & dtIPPainAssessments.Rows(iV).Item("IPD_EDDATE") & "</td>"
                            Else
                                sPainTable = sPainTable & "<td class='TableData'></td>"
                            End If
                            sPainTable = sPainTable & "<td class='TableData' >" & HttpUtility.HtmlEncode(dtIPPainAssessments.Rows(iV).Item("IPC_LOCATION").ToString()) & "</td>"
                            sPainTable = sPainTable & "<td class='TableData' >" & HttpUtility.HtmlEncode(dtIPPainAssessments.Rows(iV).Item("IPC_INTENSITY").ToString()) & "</td>"

                            ' The character column shows the text that
                            ' GetNursesCharacterAssessment returns for the row's NCH_CODE, which
                            ' means one extra lookup per detail row.
                            sPainTable = sPainTable & "<td class='TableData' >" & HttpUtility.HtmlEncode(objVitalsBLL.GetNursesCharacterAssessment(dtIPPainAssessments.Rows(iV).Item("NCH_CODE").ToString()).ToString()) & "</td>"

                            sPainTable = sPainTable & "<td class='TableData' >" & HttpUtility.HtmlEncode(dtIPPainAssessments.Rows(iV).Item("IPC_FREQUENCY").ToString()) & "</td>"
                            sPainTable = sPainTable & "<td class='TableData' >" & HttpUtility.HtmlEncode(dtIPPainAssessments.Rows(iV).Item("IPC_DURATION").ToString()) & "</td>"

                            ' A DBNull radiation still yields an empty cell, so every row keeps
                            ' eight cells to line up with the eight header columns.
                            If Not IsDBNull(dtIPPainAssessments.Rows(iV).Item("IPC_RADIATION")) Then
                                sPainTable = sPainTable & "<td class='TableData' >" & HttpUtility.HtmlEncode(dtIPPainAssessments.Rows(iV).Item("IPC_RADIATION").ToString()) & "</td>"
                            Else
                                sPainTable = sPainTable & "<td class='TableData'></td>"
                            End If

                            sPainTable = sPainTable & "</tr>"

                        Next

                        ' Once at least one detail row exists this check always passes, because
                        ' each row adds markup.
                        If sPainTable <> String.Empty Then
                            sb.AppendLine("<div style='padding:5px;' class='TSDashBoard SixtyPerW W98'>")
                            sb.AppendLine("<div class='FLM10'>")

                            sb.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                            sb.AppendLine("<tr><td style='height: 4px;font-size: 12px;background-color: rgb(14, 152, 218);color: white;width: auto;padding: 4px;padding-bottom:16px;margin-top: 5px;border-radius: 0px 10px 10px 0px;-webkit-border-radius: 0px 10px 10px 0px;-moz-border-radius: 0px 10px 10px 0px;-o-border-radius: 0px 10px 10px 0px;display: inline-block;z-index: 100;'>Pain Assessment</td></tr>")
                            sb.AppendLine("<tr><td><div class='DashContent LGBorder LGShadow' style='margin-top:0px;' ><table class='TableData FS11 TableDataHover' style='width:100%;table-layout: fixed'>")
                            ' The header order must match the cell order built above: Sl#, date,
                            ' location, intensity, character, frequency, duration, radiation.
                            ' Adding or moving a column means changing both places together.
                            sb.AppendLine("<tr><td class='TableHead' style='width:5%' >Sl#</td><td class='TableHead' style='width:35%;word-wrap: break-word;' >Date & Time</td><td class='TableHead' style='width:23%;word-wrap: break-word;' >Location</td><td class='TableHead' style='width:15%;    word-wrap: break-word;' >Intensity</td><td class='TableHead' style='width:15%;    word-wrap: break-word;' >Character</td><td class='TableHead' style='width:15%;    word-wrap: break-word;' >Frequency</td><td class='TableHead' style='width:15%;    word-wrap: break-word;'>Duration</td><td class='TableHead' style='width:15%;    word-wrap: break-word;' >Radiation</td></tr>")
                            sb.AppendLine(sPainTable & "</table></div></td></tr>")
                            sb.AppendLine("</table>")
                            sb.AppendLine("</div>")
                            sb.AppendLine("</div>")
                        End If
                    End If


                Next

            Else

                ' This banner appears only when no assessment rows come back at all. Assessments
                ' that have no pain data still produce their header bars instead.
                sb.AppendLine("<div style='margin-top: 19px;width: 80%; text-align: center;  font-size: 1.5em; text-transform: uppercase;  border: 2px solid rgb(255, 254, 253);  padding: 4px;  background-color: rgb(105, 101, 101);  color: rgb(246, 247, 240);  margin-left: 10%;  border-radius: 32px;box-shadow: 5px 6px 5px 1px #ccc;' >There is no assessment summary available.")
                sb.AppendLine("</div>")

            End If
            sHTMLContent = sb.ToString

        Catch ex As Exception
            ' The failure is written to a text file with the method name, message and source, and
            ' nothing is rethrown. sHTMLContent stays unassigned, so the caller receives Nothing
            ' rather than partial HTML.
            goFunctions = New AppSettings
            goFunctions.SaveTextToFile("Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + ex.Message + " Exception Source : " + ex.Source)
        End Try
        Return sHTMLContent
    End Function

End Class
