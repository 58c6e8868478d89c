' Builds the HTML for a consultation's treatment summary as a series of dashboard panels, and also
' saves hidden consult text through the data layer. The builder method reads from four sources in
' a fixed order: the first treatment summary row, the coded diagnosis list plus the DTO's
' free-text diagnoses, the first nurse assessment row, and the vitals for the visit. Each source
' adds its own panels to one StringBuilder. The vitals panel and its chart are built in a separate
' builder and appended last. Any exception is logged, and whatever HTML was built before the
' failure is returned.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.CasConstants
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Text
Partial Public Class OpConsultBLL

    ''' <summary>
    ''' The DTO supplies the consult key and the other and narrative diagnosis text. When
    ''' MultiVitals is "Y", every vitals row for the visit is listed. Any other value lists only the
    ''' latest row that has a nonzero measure. When userlog is True, a "For / Entered by" footer is
    ''' added to the summary panels. ProvDiagCaption "Y" prefixes provisional diagnoses with
    ''' "Provisional: ", and any other value uses "? ". If no source has data, the result is an
    ''' empty builder rather than Nothing.
    ''' </summary>
    Public Function DrawTreatmentSummaryclobdata(_OpConsultDto As OpConsultDto, ptno As String, vsc_slno As String, docode As String, visitdate As Date, ByVal MultiVitals As String _
                                      , Optional ByVal userlog As Boolean = False, Optional ByVal ProvDiagCaption As String = "Y") As StringBuilder
        ' The builder is created outside the Try so that the Catch block can still return the HTML
        ' built before an exception.
        Dim _strHtml As New StringBuilder
        Try
            ' This one instance is used twice: for the treatment summary here and for the nurse
            ' assessment further down.
            Dim _ObjMigratedDataBLL As New MigratedDataBLL
            Dim dtTreatmentSummary As New DataTable
            ' Only the first row of this table is read. Any further rows are ignored.
            dtTreatmentSummary = _ObjMigratedDataBLL.GetTreatmentSummary(ptno, vsc_slno, docode)
            ' This is used only to format the vitals entry dates in the vitals panel.
            Dim oClassDbFunctions As New ClassDbFunctions
            ' The attribution footer is built once and then appended to every summary panel and to
            ' the coded diagnosis panel. It stays empty unless userlog is True and a name is
            ' present.
            Dim sTmpStringEnd As New StringBuilder
            Dim sTmpUserName As String = ""
            Dim sTmpDocName As String = ""
            ' With no treatment summary row, all the summary panels are skipped. The diagnosis,
            ' allergy and vitals sections below still run.
            If dtTreatmentSummary.Rows.Count > 0 Then
                If userlog = True Then
                    If (Not (IsDBNull(dtTreatmentSummary.Rows(0)("username")))) Then
                        sTmpUserName = dtTreatmentSummary.Rows(0)("username")
                    End If
                    If (Not (IsDBNull(dtTreatmentSummary.Rows(0)("DOCNAME")))) Then
                        sTmpDocName = dtTreatmentSummary.Rows(0)("DOCNAME")
                    End If
                    ' The wrapper div is opened and closed by the same test, so the markup stays
                    ' balanced. When both names are empty, nothing is written.
                    If sTmpDocName <> "" Or sTmpUserName <> "" Then
                        sTmpStringEnd.AppendLine("<div style='float: right;font-weight: bold;'>")
                    End If
                    ' The wording depends on which names exist. With both names, the footer reads
                    ' " For <doctor>", then a line break, then " Entered by :<user>". With only
                    ' the doctor's name, it reads " Entered by <doctor>".
                    If sTmpDocName <> "" Then
                        If sTmpUserName <> "" Then
                            sTmpStringEnd.AppendLine(" For " & System.Web.HttpUtility.HtmlEncode(sTmpDocName))
                        Else
                            sTmpStringEnd.AppendLine(" Entered by " & System.Web.HttpUtility.HtmlEncode(sTmpDocName))
                        End If
                        sTmpStringEnd.AppendLine(" </br>")
                    End If
                    If sTmpUserName <> "" Then
                        sTmpStringEnd.AppendLine(" Entered by :" & System.Web.HttpUtility.HtmlEncode(sTmpUserName))
                    End If

                    If sTmpDocName <> "" Or sTmpUserName <> "" Then
                        sTmpStringEnd.AppendLine("</div>")
                    End If
                End If
                ' Each section gets a panel only when its column is not DBNull. An empty string
                ' still produces a panel with an empty body. All the panels share the same
                ' heading, body and footer layout.
                If Not IsDBNull(dtTreatmentSummary.Rows(0)("OPC_DIAGNOSIS")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>Diagnosis <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-left:10px;'>")
                    ' The column's text is written as stored, so any HTML it holds becomes part of
                    ' the panel.
                    _strHtml.AppendLine(CType(dtTreatmentSummary.Rows(0)("OPC_DIAGNOSIS"), String))
                    _strHtml.AppendLine("</div>")
                    If sTmpStringEnd.Length > 0 Then
                        _strHtml.AppendLine(sTmpStringEnd.ToString)
                    End If
                    _strHtml.AppendLine("</div>")
                End If

                If Not IsDBNull(dtTreatmentSummary.Rows(0)("OPC_CHIEFCOMP")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>Chief Complaints <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-left:10px;'>")
                    _strHtml.AppendLine(CType(dtTreatmentSummary.Rows(0)("OPC_CHIEFCOMP"), String))
                    _strHtml.AppendLine("</div>")
                    If sTmpStringEnd.Length > 0 Then
                        _strHtml.AppendLine(sTmpStringEnd.ToString)
                    End If
                    _strHtml.AppendLine("</div>")
                End If

                If Not IsDBNull(dtTreatmentSummary.Rows(0)("OPC_HOPRESENTILLNESS")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>History of Present Illness <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-left:10px;'>")
                    _strHtml.AppendLine(CType(dtTreatmentSummary.Rows(0)("OPC_HOPRESENTILLNESS"), String))
                    _strHtml.AppendLine("</div>")
                    If sTmpStringEnd.Length > 0 Then
                        _strHtml.AppendLine(sTmpStringEnd.ToString)
                    End If
                    _strHtml.AppendLine("</div>")
                End If


                If Not IsDBNull(dtTreatmentSummary.Rows(0)("OPC_HOPASTILLNESS")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>History of Past Illness <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-left:10px;'>")
                    _strHtml.AppendLine(CType(dtTreatmentSummary.Rows(0)("OPC_HOPASTILLNESS"), String))
                    _strHtml.AppendLine("</div>")
                    If sTmpStringEnd.Length > 0 Then
                        _strHtml.AppendLine(sTmpStringEnd.ToString)
                    End If
                    _strHtml.AppendLine("</div>")
                End If

                If Not IsDBNull(dtTreatmentSummary.Rows(0)("OPC_CLINICALEXAMINATION")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>Clinical/Systemic Examination <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-left:10px;'>")
                    _strHtml.AppendLine(CType(dtTreatmentSummary.Rows(0)("OPC_CLINICALEXAMINATION"), String))
                    _strHtml.AppendLine("</div>")
                    If sTmpStringEnd.Length > 0 Then
                        _strHtml.AppendLine(sTmpStringEnd.ToString)
                    End If
                    _strHtml.AppendLine("</div>")
                End If


                If Not IsDBNull(dtTreatmentSummary.Rows(0)("OPC_TREATMENTPLAN")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>Care/Treatment Plan <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-left:10px;'>")
                    _strHtml.AppendLine(CType(dtTreatmentSummary.Rows(0)("OPC_TREATMENTPLAN"), String))
                    _strHtml.AppendLine("</div>")
                    If sTmpStringEnd.Length > 0 Then
                        _strHtml.AppendLine(sTmpStringEnd.ToString)
                    End If
                    _strHtml.AppendLine("</div>")
                End If

                If Not IsDBNull(dtTreatmentSummary.Rows(0)("OPC_INVGSTORDER")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>Investigation <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;text-align:left;margin-left:10px;'>")
                    _strHtml.AppendLine(CType(dtTreatmentSummary.Rows(0)("OPC_INVGSTORDER"), String))
                    _strHtml.AppendLine("</div>")
                    If sTmpStringEnd.Length > 0 Then
                        _strHtml.AppendLine(sTmpStringEnd.ToString)
                    End If
                    _strHtml.AppendLine("</div>")
                End If

                If Not IsDBNull(dtTreatmentSummary.Rows(0)("OPC_PRESCRIPTION")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>Prescription <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;text-align:left;margin-left:10px;'>")
                    _strHtml.AppendLine(CType(dtTreatmentSummary.Rows(0)("OPC_PRESCRIPTION"), String))
                    _strHtml.AppendLine("</div>")
                    If sTmpStringEnd.Length > 0 Then
                        _strHtml.AppendLine(sTmpStringEnd.ToString)
                    End If
                    _strHtml.AppendLine("</div>")
                End If

                ' Unlike the other summary panels, General Notes never gets the attribution
                ' footer.
                If Not IsDBNull(dtTreatmentSummary.Rows(0)("opc_GeneralNotes")) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>General Notes <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;text-align:left;margin-left:10px;'>")
                    ' The DBNull check above lets the value be concatenated directly into a
                    ' word-wrapping inner div.
                    _strHtml.AppendLine("<div style='word-wrap: break-word;margin-left:3px;'>" & dtTreatmentSummary.Rows(0)("opc_GeneralNotes") & "</div>")
                    _strHtml.AppendLine("</div>")
                    _strHtml.AppendLine("</div>")
                End If
            End If

            ' This diagnosis panel does not depend on the treatment summary row. A visit can
            ' therefore show two panels titled "Diagnosis", one from OPC_DIAGNOSIS and this one.
            Dim oDiagnosisBLL As New DiagnosisBLL
            Dim dtDiagList As New DataTable
            Dim bHasRecord As Boolean = False
            Dim iseq As Integer = 0
            ' Diagnoses are loaded by patient number and the DTO's consult key, and both remaining
            ' filters are empty strings.
            dtDiagList = oDiagnosisBLL.LoadDiagnosis(ptno, _OpConsultDto.OpnKey, "", "")
            ' The panel opens when there are coded rows or when either free-text field has any
            ' length. The length test here uses the untrimmed text, but the subsections below test
            ' the trimmed text. So text made only of spaces opens the panel without adding a
            ' subsection.
            If (dtDiagList IsNot Nothing AndAlso dtDiagList.Rows.Count > 0) Or _OpConsultDto.OtherDiagnosis.Length > 0 Or _OpConsultDto.NarrativeDiagnosis.Length > 0 Then
                _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                _strHtml.AppendLine("<h4>Diagnosis <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;'>")

                Dim stmp As String = ""
                If dtDiagList.Rows.Count > 0 Then
                    _strHtml.AppendLine("<table class='TableData FS11 TableDataHover' style='width:100%;'>")
                    _strHtml.AppendLine("<tr>")
                    _strHtml.AppendLine("<td class='TableHead' style='width:5%;'>Sl#</td>")
                    _strHtml.AppendLine("<td class='TableHead' style='width:15%;'>Diagnosis Level</td>")
                    _strHtml.AppendLine("<td class='TableHead' style='width:50%;'>Diagnosis Name</td>")
                    _strHtml.AppendLine("<td class='TableHead' style='width:10%;'>Onset Date</td>")
                    _strHtml.AppendLine("<td class='TableHead' style='width:20%;'>Entered by</td>")
                    _strHtml.AppendLine("</tr>")

                    iseq = 0
                    Dim Row As DataRow
                    Dim Rows As DataRow()
                    ' An empty filter keeps every row, and the rows are sorted ascending by
                    ' ICD_LEVEL. Level 1 (principal) rows therefore come before level 2
                    ' (secondary) rows.
                    Rows = dtDiagList.Select("", "ICD_LEVEL")

                    For Each Row In Rows
                        ' The serial number follows the sorted order, not the table's order. For
                        ' example, a secondary row stored first and a principal row stored second
                        ' are numbered 2 and 1 respectively.
                        iseq += 1

                        _strHtml.AppendLine("<tr>")
                        _strHtml.AppendLine("<td class='TableData' style='width:5%;'>" & iseq & "</td>")

                        _strHtml.AppendLine("<td class='TableData' style='width:15%;'>")
                        ' Levels other than 1 and 2 leave the level cell empty.
                        If Row("ICD_LEVEL") = 2 Then
                            _strHtml.AppendLine("Secondary Diagnosis")
                        ElseIf Row("ICD_LEVEL") = 1 Then
                            _strHtml.AppendLine("Principal Diagnosis")
                        End If
                        _strHtml.AppendLine("</td>")
                        _strHtml.AppendLine("<td class='TableData' style='width:50%;'>")

                        ' An ICD_TYPE of 1 marks a provisional diagnosis. ProvDiagCaption chooses
                        ' the prefix text written before the code.
                        If Row("ICD_TYPE") = 1 Then
                            If ProvDiagCaption = "Y" Then
                                _strHtml.AppendLine("Provisional: ")
                            Else
                                _strHtml.AppendLine("? ")
                            End If

                        End If
                        stmp = ""

                        ' Convert.ToString turns DBNull into "". A missing code or description
                        ' therefore gives an empty bold tag and not an error. Both values are
                        ' HTML-encoded.
                        _strHtml.AppendLine("<b>" & System.Web.HttpUtility.HtmlEncode(Convert.ToString(Row("ICD_CODE"))) & "</b> - " & System.Web.HttpUtility.HtmlEncode(Convert.ToString(Row("ICD_DESC"))))
                        _strHtml.AppendLine("</td>")

                        _strHtml.AppendLine("<td class='TableData' style='width:10%;'>")
                        If Not IsDBNull(Row("STARTDATE")) Then
                            ' The start date is written with its default ToString, so its format
                            ' follows the thread culture.
                            _strHtml.AppendLine(Row("STARTDATE").ToString)
                        End If
                        _strHtml.AppendLine("</td>")

                        _strHtml.AppendLine("<td class='TableData' style='width:20%;'>")
                        ' Blank or whitespace-only user names leave the cell empty.
                        If Not IsDBNull(Row("UserName")) AndAlso Not String.IsNullOrEmpty(Row("UserName").ToString.Trim) Then
                            _strHtml.AppendLine(System.Web.HttpUtility.HtmlEncode(CType(Row("UserName"), String)))
                        End If
                        _strHtml.AppendLine("</td>")

                        _strHtml.AppendLine("</tr>")
                    Next
                    _strHtml.AppendLine("</table>")
                End If

                ' The other-diagnosis text is trimmed and HTML-encoded before it is written, under
                ' its own grey subheading.
                If _OpConsultDto.OtherDiagnosis.Trim.Length > 0 Then
                    _strHtml.AppendLine("<div class='SubText' style='background-color:#DADADA;color:black;'> Other Diagnosis </div><br/>")
                    _strHtml.AppendLine("<article>")
                    _strHtml.AppendLine(System.Web.HttpUtility.HtmlEncode(_OpConsultDto.OtherDiagnosis.Trim))
                    _strHtml.AppendLine("</article>")
                End If

                ' The narrative text is trimmed and written inside an article element under its
                ' own subheading.
                If _OpConsultDto.NarrativeDiagnosis.Trim.Length > 0 Then
                    _strHtml.AppendLine("<div class='SubText' style='background-color:#DADADA;color:black;'> Narrative Diagnosis </div><br/>")
                    _strHtml.AppendLine("<article>")
                    _strHtml.AppendLine(_OpConsultDto.NarrativeDiagnosis.Trim)
                    _strHtml.AppendLine("</article>")
                End If

                ' This panel reuses the treatment summary footer, even though its rows come from
                ' the diagnosis list.
                If sTmpStringEnd.Length > 0 Then
                    _strHtml.AppendLine(sTmpStringEnd.ToString)
                End If
                _strHtml.AppendLine("</div>")
                _strHtml.AppendLine("</div>")
            End If

            Dim dtAssessmentData As New DataTable
            ' Only the first nurse assessment row is used, and only its allergy and username
            ' columns.
            dtAssessmentData = _ObjMigratedDataBLL.GetNurseAssessment(ptno, vsc_slno, docode)
            If dtAssessmentData.Rows.Count > 0 Then
                If (Not (IsDBNull(dtAssessmentData.Rows(0)("NAC_ALLERGY")))) Then
                    _strHtml.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder LGShadow W98'>")
                    _strHtml.AppendLine("<h4>Allergies <img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")
                    _strHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-left:10px;'>")
                    _strHtml.AppendLine(CType(dtAssessmentData.Rows(0)("NAC_ALLERGY"), String))
                    _strHtml.AppendLine("</div>")
                    ' The allergy panel has its own footer built from the assessment's username.
                    ' This footer appears whether or not userlog is set.
                    If Not IsDBNull(dtAssessmentData.Rows(0)("username")) Then
                        _strHtml.AppendLine("<div style='float: right;font-weight: bold;'>")
                        _strHtml.AppendLine(" Entered by :" & System.Web.HttpUtility.HtmlEncode(Convert.ToString(dtAssessmentData.Rows(0)("username"))))
                        _strHtml.AppendLine("</div>")
                    End If
                    _strHtml.AppendLine("</div>")
                End If
            End If

            ' Vitals markup goes into its own builder so that it can be appended after all the
            ' other panels, or left out when nothing is built.
            Dim _strTPRChart As New StringBuilder
            Dim Chart As String = ""
            Dim _objVitalsBLL As New VitalsBLL
            Dim dtVitals As New DataTable
            Dim RowVital As DataRow

            Dim blnFlag As Boolean
            Dim sTmpDate As String
            ' TPR chart
            dtVitals = _objVitalsBLL.RetrieveByVisitDate(ptno, 10, visitdate, vsc_slno, "Y")
            ' Finds the newest row, by ENT_DATE, in which at least one measure is nonzero.
            ' FirstOrDefault gives Nothing when every row is all zeros. In that case the whole
            ' vitals panel is skipped.
            Dim drw As DataRow = dtVitals.Select("Temperature<>0 or Pulse<>0 or Respiration<>0 or SBP<>0 or WEIGHT<>0 or HEIGHT<>0 or BMI<>0 or BSA<>0 or HR<>0 or HEADC<>0 or BIRTHWEIGHT<>0 or WAISTC<>0 or HIPC<>0 or MIDARMC<>0 or HEADNECKC<>0 or SPO2<>0 or CRT<>0 or BGLEVEL<>0 or PAINSCORE<>0 or EWS<>0 ", "ENT_DATE desc").FirstOrDefault
            If dtVitals.Rows.Count > 0 AndAlso drw IsNot Nothing Then
                _strTPRChart.AppendLine("<div id='divTPRChart' class='TSDashBoard SixtyPerW LGBorder LGShadow W98' >")
                _strTPRChart.AppendLine("<h4>Vitals<img src='../img/minimize16.png' border='0' class='DocMaximize FLR' title='Minimize View'></h4>")

                blnFlag = True
                sTmpDate = String.Empty
                ' Multi mode walks every row of dtVitals, unfiltered. A row's date header is
                ' written only when its indication markup is not blank, so rows that produce no
                ' markup leave no trace.
                If MultiVitals = "Y" Then
                    If drw IsNot Nothing Then
                        _strTPRChart.AppendLine("<div style='width:25%;float:left;margin-left:10px;'>")
                        _strTPRChart.AppendLine("<table style='width:100%;border:1px solid #999494;' id='tblVitals' cellspacing='0' cellpadding='0'>")
                        _strTPRChart.AppendLine("<tr><th colspan='2' style='color:#fff;background-color: #999494;padding: 5px;'>Vitals</th></tr>")
                        For Each RowVital In dtVitals.Rows
                            Dim EMRVitalsIndication As String = EMRVitalswithPanicDataColorIndication(RowVital, "")
                            If EMRVitalsIndication.Trim.Length > 0 Then
                                ' Each timestamp header goes directly above the markup for that
                                ' row's readings.
                                _strTPRChart.AppendLine("<tr><th colspan='2' style='background-color: #CFCFCF;padding: 5px;color: black;text-align:left;'>" & oClassDbFunctions.GetDateString(CType(RowVital("ENT_DATE"), Date), "dd/MM/yyyy hh:mm:ss tt") & "</th></tr>")
                                _strTPRChart.Append(EMRVitalsIndication)
                            End If
                            EMRVitalsIndication = ""
                        Next
                        _strTPRChart.AppendLine("</table>")
                        _strTPRChart.AppendLine("</div>")
                        ' The chart container opens beside the vitals table. Its id, divChart, is
                        ' the target passed to GetChart below.
                        _strTPRChart.AppendLine("<div class='DashContent' ID='divChart' style='width:70%;float:right;'>")
                    Else
                        _strTPRChart.AppendLine("<div class='DashContent' ID='divChart' style='width:auto;'>")
                    End If
                Else
                    If drw IsNot Nothing Then
                        _strTPRChart.AppendLine("<div style='width:25%;float:left;margin-left:10px;'>")
                        _strTPRChart.AppendLine("<table style='width:100%;border:1px solid #999494;' id='tblVitals' cellspacing='0' cellpadding='0'>")
                        _strTPRChart.AppendLine("<tr><th colspan='2' style='color:#fff;background-color: #999494;padding: 5px;'>Last Vitals</th></tr>")

                        ' Single mode shows only the newest row found by the earlier query, under
                        ' a "Last Vitals" heading.
                        Dim EMRVitalsIndication As String = EMRVitalswithPanicDataColorIndication(drw, "")
                        If EMRVitalsIndication.Trim.Length > 0 Then
                            _strTPRChart.AppendLine("<tr><th colspan='2' style='background-color: #CFCFCF;padding: 5px;color: black;text-align:left;'>" & oClassDbFunctions.GetDateString(CType(drw("ENT_DATE"), Date), "dd/MM/yyyy hh:mm:ss tt") & "</th></tr>")
                            _strTPRChart.Append(EMRVitalsIndication)
                        End If

                        _strTPRChart.AppendLine("</table>")
                        _strTPRChart.AppendLine("</div>")
                        _strTPRChart.AppendLine("<div class='DashContent' ID='divChart' style='width:70%;float:right;'>")
                    Else
                        _strTPRChart.AppendLine("<div class='DashContent' ID='divChart' style='width:auto;'>")
                    End If
                End If

                ''FusionCharts chart initialization
                Dim strQ As String = ""
                Dim strZ As String = ""
                Dim strI As String = ""
                Dim strR As String = ""
                ' These display attributes are copied into the graph element's opening tag.
                Dim strrender_as As String = "useRoundEdges='1'  bgColor='FFFFFF,FFFFFF' showBorder='0' "
                ' The chart data comes from a new query with different arguments, so it can cover
                ' different rows from the table above. This also replaces dtVitals.
                dtVitals = _objVitalsBLL.RetrieveByVisitDate(ptno, 5, visitdate, "", "")
                ' The chart is added only when at least one row has a nonzero temperature, pulse
                ' or respiration. Rows with only other measures do not count.
                If dtVitals.Select("Temperature<>0 or Pulse<>0 or Respiration<>0", "ENT_DATE desc").Length > 0 Then
                    strQ = "<graph caption='TPR Charts' subcaption=''  xAxisName='Date' yAxisName='Values' " _
                                   & "showNames='1' showValues='0' decimalPrecision='0' " _
                                   & "formatNumberScale='0'  " & strrender_as & " >"
                    strZ = "<dataset seriesName='Temperature'>"
                    strI = "<dataset seriesName='Pulse'>"
                    strR = "<dataset seriesName='Respiration'>"
                    strQ &= "<categories>"
                    ' Rows are taken newest first. Each row appends one category label and one set
                    ' value to each of the three series, so the series stay aligned by position.
                    ' For example, three qualifying rows give three categories and three sets per
                    ' dataset.
                    For Each RowVital In dtVitals.Select("Temperature<>0 or Pulse<>0 or Respiration<>0", "ENT_DATE desc")
                        strQ &= "<category Label='" & oClassDbFunctions.GetDateString(CType(RowVital("ENT_DATE"), Date), "dd/MM/yy hh:mm tt") & "'/>"
                        ' Each value is written with its default string form, so a zero in one
                        ' series still appears beside the other series' nonzero values.
                        strZ &= "<set value='" & RowVital("TEMPERATURE") & "' /> "
                        strI &= "<set value='" & RowVital("PULSE") & "' /> "

                        strR &= "<set value='" & RowVital("RESPIRATION") & "' /> "
                    Next
                    strQ &= "</categories>"
                    strZ &= "</dataset>"
                    strI &= "</dataset>"
                    strR &= "</dataset>"

                    ''TPR chart data
                    strQ = strQ & strZ & strI & strR & "</graph>"
                    ' The chart type, size, container id and the assembled graph XML are passed to
                    ' GetChart. Its result is added to the vitals builder.
                    _strTPRChart.AppendLine(GetChart("MSColumn2D", "100%", "250px", "divChart", strQ))
                End If
            End If

            ' The vitals builder is appended last, so the vitals panel always follows the summary,
            ' diagnosis and allergy panels.
            If _strTPRChart.Length > 0 Then
                _strHtml.AppendLine(_strTPRChart.ToString())
            End If

            Return _strHtml
        Catch ex As Exception
            Dim objGenFunction As New AppSettings
            ' The log entry holds the method name, the exception message and the request's raw
            ' URL. This line relies on a current HTTP request being available.
            objGenFunction.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl)
            ' A failure returns the partial HTML, not an error. The caller therefore cannot tell a
            ' failure apart from a summary with little data.
            Return _strHtml
        End Try
    End Function

    ''' <summary>
    ''' A new data layer object is created for each call, and its Boolean result is returned
    ''' unchanged.
    ''' </summary>
    Public Function saveHiddenConsult(ptno As String, visitno As String, docode As String, sHiddenConsult As String, dVisitDate As Date) As Boolean
        Dim objOpConsultDAL As OpConsultDAL = New OpConsultDAL()
        Return objOpConsultDAL.saveHiddenConsult(ptno, visitno, docode, sHiddenConsult, dVisitDate)
    End Function

End Class
