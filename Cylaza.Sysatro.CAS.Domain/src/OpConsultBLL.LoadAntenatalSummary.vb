' Builds one HTML fragment that summarises a patient's antenatal record for a consultation, by
' reading several tables and writing dashboard boxes into a single StringBuilder. The
' previous-pregnancy section comes first and decides whether a wrapping outer table is opened.
' Every later section is written only when the antenatal notes loaded for OPNKey have rows, and
' most of them read only the first of those rows. The sections follow in a fixed order: diagnosis,
' course visits, obstetric remarks, history and examinations, ultrasound, assessment, discussion
' topics and gynaecology. Any exception is logged with the request URL, and the whole result then
' becomes an empty string.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.SqlClient
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.HttpContext
Imports System.Reflection
Imports CylaZa.Mediware.CAS.SqlDataLayer.OPConsultDL
Imports CylaZa.Mediware.CAS.SqlDataLayer.OPBillDL

Partial Public Class OpConsultBLL
#Region "patient Summary"
    ''' <summary>
    ''' Returns the summary HTML, or an empty string when no source has data or any step throws.
    ''' OPNKey and PatientNo both go to the previous-pregnancy load. OPNKey alone selects the
    ''' antenatal notes, and PatientNo alone selects the course visits and obstetric remarks.
    ''' Passing "HIDECOLUMNS" as Type drops five columns from the course table. Most sections are
    ''' written as &lt;tr&gt;&lt;td&gt; rows meant to sit under the outer table opened for previous
    ''' pregnancies. When no previous pregnancy loads, those rows are emitted with no enclosing
    ''' table from this method.
    ''' </summary>
    Public Function LoadAntenatalSummary(PatientNo As String, OPNKey As Int32, Optional ByVal DoCode As String = "", Optional ByVal Type As String = Nothing) As String
        ' A single AntenatalBLL instance serves every antenatal load below: previous pregnancies,
        ' notes, course visits and obstetric remarks. It is created once and reused, so the loads
        ' run one after another on the same object.
        Dim objAntenatal As AntenatalBLL = New AntenatalBLL()
        Dim dt As DataTable
        Dim dtNotes As DataTable
        ' objGenFunc is used only for GetDateString. That call turns the vaccination dates, LMP
        ' and the three EDD values into text, each with the dd/MM/yyyy pattern passed in.
        Dim objGenFunc As New ClassDbFunctions
        ' This first table is only a placeholder, because the previous-pregnancy load replaces dt
        ' straight away. dt is reused later for the course visits.
        dt = New DataTable
        Dim strBuilder As New System.Text.StringBuilder
        ' objGenFunction is kept for the catch block, where it writes the failure log. No other
        ' part of the method uses it.
        Dim objGenFunction As New AppSettings
        dtNotes = New DataTable
        ' strHideType stays empty unless the caller supplies a Type. Only the exact value
        ' "HIDECOLUMNS" changes the output, and it changes only the antenatal course table.
        Dim strHideType As String = ""
        ' blnOuterTable records whether the previous-pregnancy section opened the wrapping table.
        ' The closing tag at the end is written only in that case, so the open and close tags of
        ' that table always pair up.
        Dim blnOuterTable As Boolean = False
        strBuilder.Append("")
        Try
            ' The previous-pregnancy load gets both keys and the "SUMMARY" mode string. Its result
            ' is the first value held in dt, which later also carries the course table.
            dt = objAntenatal.LoadPrevPregnancyDetails(OPNKey, PatientNo, "SUMMARY")
            ' VB string comparison treats Nothing as an empty string. So a Type of Nothing and a
            ' Type of "" both skip this copy and leave strHideType empty.
            If Type <> Nothing Then
                strHideType = Type
            End If
            ' If the load returns Nothing or an empty table, the whole previous-pregnancy box is
            ' skipped and blnOuterTable stays False. In that case this method neither opens nor
            ' closes the outer table.
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' This outer table is the container that later sections write their <tr><td>
                    ' rows into. It is opened only here, so it exists only when at least one
                    ' previous pregnancy loads.
                    strBuilder.AppendLine("<table class='W100  LGBorder' style='width:100%;'>")
                    blnOuterTable = True
                    ' The previous-pregnancy box fills the first row and cell of the outer table.
                    ' The matching close tags come after the data loop.
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td>")
                    strBuilder.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                    ' Every section box follows the same pattern: a TSDashBoard div, an h4 heading
                    ' carrying the maximize image, then a DashContent div that holds the data. The
                    ' closing tags must be written in reverse order at the end of each section, or
                    ' later boxes nest inside earlier ones.
                    strBuilder.AppendLine("<h4>Previous Pregnancies <img src='../img/maximize16.png' border='0' class='DocMaximize FLR' title='Maximize View'></h4>")
                    strBuilder.AppendLine("<div class='DashContent' style='margin-bottom: 0px;'>")
                    strBuilder.AppendLine("<table class='TableData  TableDataHover' style='width:100%;'>")
                    ' The header row has ten cells, and each data row below writes ten cells in
                    ' the same order. The order is serial number, year, gender, gestational age,
                    ' birth weight, delivery type, birthplace, duration, current status and
                    ' comments. Adding or moving a column means changing both places.
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td class='TableData'>Sl.No</td>")
                    strBuilder.AppendLine("<td class='TableData'> Year</td>")
                    strBuilder.AppendLine("<td class='TableData'> Gender</td>")
                    strBuilder.AppendLine("<td class='TableData'> Gest.age(weeks)</td>")
                    strBuilder.AppendLine("<td class='TableData'> Birth wt.(kg)</td>")
                    strBuilder.AppendLine("<td class='TableData'> Type of delivery</td>")
                    strBuilder.AppendLine("<td class='TableData'> Place of birth</td>")
                    strBuilder.AppendLine("<td class='TableData'> Duration</td>")
                    strBuilder.AppendLine("<td class='TableData'> Current status</td>")
                    strBuilder.AppendLine("<td class='TableData'> Comments</td>")
                    strBuilder.AppendLine("</tr>")
                    ' SNo is a running counter that starts at 1. The first column therefore
                    ' numbers the rows in the order they loaded, rather than showing any stored
                    ' key; the third pregnancy shows 3.
                    Dim SNo = 1
                    For Each drPreg As DataRow In dt.Rows
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td class='TableData'>" & SNo & "</td>")
                        ' Year, gestational age, delivery type, birthplace, duration and status
                        ' are written as stored. Only birth weight and comments get any special
                        ' handling.
                        strBuilder.AppendLine("<td class='TableData'>" & drPreg("PP_YEAR") & "</td>")
                        If IsDBNull(drPreg("PP_GENDER")) = False Then
                            ' Gender codes map only "F" to Female and "M" to Male. Any other
                            ' non-null code, and a null, both give an empty cell, so the row keeps
                            ' its ten cells.
                            If drPreg("PP_GENDER") = "F" Then
                                strBuilder.AppendLine("<td class='TableData'>Female</td>")
                            ElseIf drPreg("PP_GENDER") = "M" Then
                                strBuilder.AppendLine("<td class='TableData'>Male</td>")
                            Else
                                strBuilder.AppendLine("<td class='TableData'></td>")
                            End If
                        Else
                            strBuilder.AppendLine("<td class='TableData'></td>")
                        End If
                        strBuilder.AppendLine("<td class='TableData'>" & drPreg("PP_GESTAGE") & "</td>")
                        ' Val reads the leading number from the birth weight. A value of "3.2"
                        ' shows 3.2, and "3.2kg" passes the test and shows the stored "3.2kg". A
                        ' value of "0", or text with no leading number such as "NA", gives 0 and
                        ' an empty cell.
                        strBuilder.AppendLine("<td class='TableData'>" & IIf(Val(drPreg("PP_BIRTHWT")) > 0, drPreg("PP_BIRTHWT"), "") & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drPreg("PP_DELTYPE") & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drPreg("PP_BIRTHPLACE") & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drPreg("PP_DURATION") & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drPreg("PPC_CURRSTATUS") & "</td>")
                        ' The comments cell is HTML-encoded, so characters such as < or & typed in
                        ' free text display literally. The break-all and pre-wrap styles let long
                        ' unbroken words wrap instead of widening the table.
                        strBuilder.AppendLine("<td class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & System.Web.HttpUtility.HtmlEncode(drPreg("PP_COMMENTS").ToString) & "</td>")
                        strBuilder.AppendLine("</tr>")
                        SNo = SNo + 1
                    Next
                    ' These five tags close the inner table, the DashContent div, the TSDashBoard
                    ' div, the cell and the row, in the reverse of their opening order. The outer
                    ' table stays open for the sections that follow.
                    strBuilder.AppendLine("</table>")
                    strBuilder.AppendLine("</div>")
                    strBuilder.AppendLine("</div>")
                    strBuilder.AppendLine("</td>")
                    strBuilder.AppendLine("</tr>")
                End If
            End If
            ' Clear removes the rows but keeps the table object. So dt still refers to a table at
            ' the final closing check, even when the course load below never runs.
            dt.Clear()
            ' The notes load passes OPNKey with empty strings and DateTime.MinValue for the other
            ' arguments. Only the first returned row is ever read, and every later section depends
            ' on this table having at least one row.
            dtNotes = objAntenatal.LoadAntenatalNotes(OPNKey, "", "", DateTime.MinValue, DateTime.MinValue, "")
            Dim strIP As String = "Y"
            If Len(strIP) > 0 Then
                strIP = strIP
            End If
            ' The diagnosis box needs the consultation record, which is found from values stored
            ' on the first notes row. Those values are the IP number, the patient number and the
            ' doctor code, with "N" as the last argument.
            If dtNotes.Rows.Count > 0 Then
                Dim oOpConsultDto As New OpConsultDto
                ' A separate OpConsultBLL instance performs the lookup, so GetOpConsultation runs
                ' on a new object rather than on the instance building this summary.
                Dim objbll As New OpConsultBLL
                oOpConsultDto = objbll.GetOpConsultation(dtNotes.Rows(0).Item("IP_NO"), dtNotes.Rows(0).Item("pt_no"), dtNotes.Rows(0).Item("Do_Code"), "N")
                ' An OpnKey of zero or less means no consultation was found, and the box is
                ' skipped. A consultation whose OtherDiagnosis is blank or only whitespace is
                ' skipped as well.
                If oOpConsultDto.OpnKey > 0 Then
                    If oOpConsultDto.OtherDiagnosis.Trim <> "" Then
                        ' The diagnosis box is appended as a bare div, without the <tr><td>
                        ' wrapper the other sections use. It therefore sits directly between rows
                        ' of the outer table rather than inside a cell.
                        strBuilder.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98' style='box-sizing: border-box;'>")
                        strBuilder.AppendLine("<h4>Diagnosis<img src='../img/maximize16.png' border='0'   class='DocMaximize FLR' title='Maximize View'></h4>")
                        ' The diagnosis text is HTML-encoded. The pre-wrap style keeps its line
                        ' breaks and spacing as typed, and break-word stops long words from
                        ' overflowing the box.
                        strBuilder.AppendLine("<div class='DashContent' style='margin-bottom: 0px;white-space:pre-wrap;word-break:break-word;padding:8px;'>" + System.Web.HttpUtility.HtmlEncode(oOpConsultDto.OtherDiagnosis) + "")
                        strBuilder.AppendLine("</div>")
                        strBuilder.AppendLine("</div>")
                    End If
                End If
            End If
            ' Course visits are loaded only when notes exist. A patient with stored course rows
            ' but no notes for this OPNKey shows no course table.
            If dtNotes.Rows.Count > 0 Then
                ' The course load is keyed on PatientNo, with zeros as the first and last
                ' arguments and strIP as the third; strIP always holds "Y" here. The result
                ' replaces dt, whose previous rows were already cleared.
                dt = objAntenatal.LoadAntenatalCourse(0, PatientNo, strIP, 0)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        ' The course box takes its own row and cell in the outer table, with the
                        ' same div and heading pattern as the previous-pregnancy box.
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td>")
                        strBuilder.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                        strBuilder.AppendLine("<h4>Antenatal Courses<img src='../img/maximize16.png' border='0'   class='DocMaximize FLR' title='Maximize View'></h4>")
                        strBuilder.AppendLine("<div class='DashContent' style='margin-bottom: 0px;'>")
                        ' The header row and each data row apply the same HIDECOLUMNS test at
                        ' matching positions. With every column shown there are eighteen. With
                        ' HIDECOLUMNS, gestational age in days, liquor status, oedema, signature
                        ' and high risk drop out, leaving thirteen. A change on one side must be
                        ' mirrored on the other, or cells shift under the wrong headings.
                        strBuilder.AppendLine("<table id='tblantcoursesumm' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td class='TableData'>Sl.No</td>")
                        strBuilder.AppendLine("<td class='TableData'>Date</td>")
                        strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> Weight (Kg)</td>")
                        strBuilder.AppendLine("<td class='TableData'> BP</td>")
                        strBuilder.AppendLine("<td class='TableData'> Complaints</td>")
                        strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> Gest. age(U)</td>")
                        ' The Then branch is left empty, so a column is written only through the
                        ' Else branch, which runs whenever strHideType is anything other than
                        ' "HIDECOLUMNS". An empty or Nothing strHideType shows every column.
                        If strHideType <> Nothing AndAlso strHideType = "HIDECOLUMNS" Then

                        Else
                            strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> Gest. age(D)</td>")
                        End If
                        strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> Fundal Ht(cm)</td>")
                        strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> Urine Sug/Pro</td>")
                        strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;' > Hb (gm%)</td>")
                        strBuilder.AppendLine("<td class='TableData'> Presentation</td>")
                        strBuilder.AppendLine("<td class='TableData'> FHS</td>")
                        ' Liquor status and oedema are hidden as a pair by one test. The matching
                        ' body test below writes or skips their two cells together.
                        If strHideType <> Nothing AndAlso strHideType = "HIDECOLUMNS" Then

                        Else
                            strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> Liquor status</td>")
                            strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> Odema .ft</td>")
                        End If
                        strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> Return visit</td>")
                        ' Signature and high risk form the third hidden group. Return visit, which
                        ' sits between the second and third groups, is always shown.
                        If strHideType <> Nothing AndAlso strHideType = "HIDECOLUMNS" Then

                        Else
                            strBuilder.AppendLine("<td class='TableData'> Signature</td>")
                            strBuilder.AppendLine("<td class='TableData' style='white-space: pre-wrap;'> High Risk</td>")
                        End If
                        strBuilder.AppendLine("<td class='TableData'> Comments</td>")
                        strBuilder.AppendLine("</tr>")
                        ' Each course row writes its cells in header order. The serial number is
                        ' taken from AC_SLNO as stored, unlike the counters the previous-pregnancy
                        ' and remarks tables compute.
                        For Each drow As DataRow In dt.Rows
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td class='TableData'>" & drow("AC_SLNO") & "</td>")
                            strBuilder.AppendLine("<td class='TableData'>" & drow("AC_DATE") & "</td>")
                            ' A weight whose leading number is zero, such as "0" or an empty
                            ' string, shows as an empty cell. A value of "58.5" shows as 58.5.
                            strBuilder.AppendLine("<td class='TableData'>" & IIf(Val(drow("AC_WEIGHT")) = 0, "", drow("AC_WEIGHT")) & "</td>")
                            ' BP and the measurements below use IsDBNull rather than Val. A stored
                            ' zero haemoglobin or fundal height therefore still displays, while a
                            ' zero weight is blanked.
                            strBuilder.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("AC_BP")), "", drow("AC_BP")) & "</td>")
                            ' The complaints cell uses the same wrapping styles as the comments,
                            ' so long complaint text breaks inside the cell.
                            strBuilder.AppendLine("<td class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & drow("ACC_COMPLAINTS").ToString & "</td>")
                            ' Gestational age by ultrasound is centred and always shown. Its days
                            ' counterpart follows under the HIDECOLUMNS test.
                            strBuilder.AppendLine("<td class='TableData' style='text-align:center;'>" & drow("AC_GESTAGEU") & "</td>")
                            ' This body test pairs with the header test for the days column. The
                            ' AC_GESTAGE cell therefore appears exactly when its heading does.
                            If strHideType <> Nothing AndAlso strHideType = "HIDECOLUMNS" Then

                            Else
                                strBuilder.AppendLine("<td class='TableData' style='text-align:center;'>" & drow("AC_GESTAGE") & "</td>")
                            End If
                            strBuilder.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("AC_FUNDALHT")), "", drow("AC_FUNDALHT")) & "</td>")
                            strBuilder.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("AC_URINESUG")), "", drow("AC_URINESUG")) & "</td>")
                            strBuilder.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("AC_HB")), "", drow("AC_HB")) & "</td>")
                            strBuilder.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("AC_PRESENTN")), "", drow("AC_PRESENTN")) & "</td>")
                            strBuilder.AppendLine("<td class='TableData'>" & IIf(IsDBNull(drow("AC_FH")), "", drow("AC_FH")) & "</td>")
                            ' The liquor status and oedema cells are written together, matching
                            ' the two headings hidden together in the header row.
                            If strHideType <> Nothing AndAlso strHideType = "HIDECOLUMNS" Then

                            Else
                                strBuilder.AppendLine("<td class='TableData'>" & drow("ACC_LIQUORSTATE") & "</td>")
                                strBuilder.AppendLine("<td class='TableData'>" & drow("AC_ODEMAFT") & "</td>")
                            End If
                            ' Return visit is read from an AND_-prefixed column while its
                            ' neighbours use AC_ or ACC_ prefixes. All of them come from the same
                            ' course row.
                            strBuilder.AppendLine("<td class='TableData'>" & drow("AND_RETVISIT") & "</td>")
                            ' Signature and high risk are hidden together here as well, so each
                            ' data row stays as wide as the header.
                            If strHideType <> Nothing AndAlso strHideType = "HIDECOLUMNS" Then

                            Else
                                strBuilder.AppendLine("<td class='TableData' style='text-align:center;'>" & drow("AC_SIGN") & "</td>")
                                strBuilder.AppendLine("<td class='TableData'>" & drow("AC_HRISK") & "</td>")
                            End If
                            ' The closing comments cell is HTML-encoded before it is written, so
                            ' markup characters in the comment show as text.
                            strBuilder.AppendLine("<td class='TableData' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>" & System.Web.HttpUtility.HtmlEncode(drow("AC_COMM").ToString) & "</td>")

                            strBuilder.AppendLine("</tr>")

                        Next
                        ' These closing tags mirror the five opened for the course section and
                        ' leave the outer table open.
                        strBuilder.AppendLine("</table>")
                        strBuilder.AppendLine("</div>")
                        strBuilder.AppendLine("</div>")
                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("</tr>")
                    End If
                End If
            End If
            ' Clearing dt again drops the course rows once they are written. The table object
            ' itself remains for the final closing check.
            dt.Clear()
            ' Everything in this block reads the first notes row, except the remarks grid, which
            ' has its own load. The block covers obstetric remarks, investigations, vaccination
            ' dates, USG, diets and counseling.
            If dtNotes.Rows.Count > 0 Then
                Dim dr As DataRow
                dr = dtNotes.Rows(0)
                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td>")
                strBuilder.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                ' The Obstetrics Remarks box is always opened when notes exist. Its remarks grid
                ' is optional, but the investigation table below is always written inside the box.
                strBuilder.AppendLine("<h4>Obstetrics Remarks <img src='../img/maximize16.png' border='0'   class='DocMaximize FLR' title='Maximize View'></h4>")
                strBuilder.AppendLine("<div class='DashContent' style='margin-bottom: 0px;'>")
                Dim dtOBRem As New DataTable
                ' Obstetric remarks are loaded by PatientNo, with zeros as the first and last
                ' arguments, not by OPNKey.
                dtOBRem = objAntenatal.LoadObstetricsRemarks(0, PatientNo, 0)
                If dtOBRem.Rows.Count > 0 Then
                    ' Seventeen headings are written here and seventeen cells per row below, in
                    ' the same order. The HbA1c heading uses <sub> for its subscript.
                    strBuilder.AppendLine("<table id='tblantObtetricsRem' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td class='TableData'>Sl.No</td>")
                    strBuilder.AppendLine("<td class='TableData'> Date</td>")
                    strBuilder.AppendLine("<td class='TableData'> Blood Group</td>")
                    strBuilder.AppendLine("<td class='TableData'> Haemoglobin</td>")
                    strBuilder.AppendLine("<td class='TableData'> Urine</td>")
                    strBuilder.AppendLine("<td class='TableData'> RBS</td>")
                    strBuilder.AppendLine("<td class='TableData'> GCT</td>")
                    strBuilder.AppendLine("<td class='TableData'> GTT</td>")
                    strBuilder.AppendLine("<td class='TableData'> HBSAG</td>")
                    strBuilder.AppendLine("<td class='TableData'> HIV</td>")
                    strBuilder.AppendLine("<td class='TableData'> VRDL</td>")
                    strBuilder.AppendLine("<td class='TableData'> TSH</td>")
                    strBuilder.AppendLine("<td class='TableData'> Platelet</td>")
                    strBuilder.AppendLine("<td class='TableData'> HCV</td>")
                    strBuilder.AppendLine("<td class='TableData'> HBA<sub>1</sub>C</td>")
                    strBuilder.AppendLine("<td class='TableData'> FBS</td>")
                    strBuilder.AppendLine("<td class='TableData'> PPBS</td>")
                    strBuilder.AppendLine("</tr>")
                    ' Srnoob starts at 0 and is incremented before its cell is written. The first
                    ' row therefore shows 1, and the third shows 3.
                    Dim Srnoob As Integer = 0
                    For Each drowOB As DataRow In dtOBRem.Rows
                        strBuilder.AppendLine("<tr>")
                        Srnoob = Srnoob + 1
                        strBuilder.AppendLine("<td class='TableData'>" & Srnoob & "</td>")
                        ' ToString on a DBNull column gives an empty string, so a missing lab
                        ' value leaves an empty cell instead of failing.
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORD_Date").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_BloodGroup").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_Haemoglobin").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_Urine").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_RBS").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_GCT").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_GTT").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_HBSAG").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_HIV").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_VRDL").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_TSH").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_Platelet").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_HCV").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_HBA1C").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_FBS").ToString & "</td>")
                        strBuilder.AppendLine("<td class='TableData'>" & drowOB("ORC_PPBS").ToString & "</td>")
                        strBuilder.AppendLine("</tr>")
                    Next
                    strBuilder.AppendLine("</table>")
                End If
                ' The investigation table is written even when no remark rows loaded. Its two text
                ' rows use ToString, so null investigation remarks or NIPT text show as empty
                ' cells.
                strBuilder.AppendLine("<table id='tblantinvgst' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td style='width:15%;'>Investigation Remarks :</td>")
                ' The 15 and 85 percent widths give the label a narrow column and the remark text
                ' the rest of the row.
                strBuilder.AppendLine("<td style='width:85%;'>" & dr.Item("ANC_REVIEW").ToString & "</td>")
                strBuilder.AppendLine("</tr>")
                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td style='width:15%;'>DM/NIPT :</td>")
                strBuilder.AppendLine("<td style='width:85%;'>" & dr.Item("ACC_NIPT").ToString & "</td>")
                strBuilder.AppendLine("</tr>")
                ' Each vaccination row appears only when its date column is not null. The label is
                ' fixed text, and the value is GetDateString's output for the dd/MM/yyyy pattern.
                If Not IsDBNull(dr.Item("AND_TD1")) Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td>TD<sub>1</sub></td>")
                    strBuilder.AppendLine("<td>" & objGenFunc.GetDateString(dr.Item("AND_TD1"), "dd/MM/yyyy") & "</td>")
                    strBuilder.AppendLine("</tr>")
                End If
                ' The TD2, TDAP, anti-D and influenza vaccine rows repeat the TD1 rule for their
                ' own columns. Any subset can appear, in this fixed order.
                If Not IsDBNull(dr.Item("AND_TD2")) Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td>TD<sub>2</sub></td>")
                    strBuilder.AppendLine("<td>" & objGenFunc.GetDateString(dr.Item("AND_TD2"), "dd/MM/yyyy") & "</td>")
                    strBuilder.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr.Item("AND_TDAP")) Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td>TDAP</td>")
                    strBuilder.AppendLine("<td>" & objGenFunc.GetDateString(dr.Item("AND_TDAP"), "dd/MM/yyyy") & "</td>")
                    strBuilder.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr.Item("AND_ANTID")) Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td>ANTINATAL ANTI D</td>")
                    strBuilder.AppendLine("<td>" & objGenFunc.GetDateString(dr.Item("AND_ANTID"), "dd/MM/yyyy") & "</td>")
                    strBuilder.AppendLine("</tr>")
                End If
                If Not IsDBNull(dr.Item("AND_INFLUVAC")) Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td>INFLUVAC</td>")
                    strBuilder.AppendLine("<td>" & objGenFunc.GetDateString(dr.Item("AND_INFLUVAC"), "dd/MM/yyyy") & "</td>")
                    strBuilder.AppendLine("</tr>")
                End If
                ' These tags close the investigation table, the DashContent and TSDashBoard divs,
                ' the cell and the row, which ends the Obstetrics Remarks section.
                strBuilder.AppendLine("</table>")
                strBuilder.AppendLine("</div>")
                strBuilder.AppendLine("</div>")
                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")
                ' The USG box opens when at least one of the six scan columns holds a value. Or
                ' evaluates all six tests, and each is only a null check.
                If Not IsDBNull(dr.Item("ANC_USG1")) Or Not IsDBNull(dr.Item("ANC_USG2")) Or Not IsDBNull(dr.Item("ANC_USG3")) Or Not IsDBNull(dr.Item("ANC_USG4")) Or Not IsDBNull(dr.Item("ANC_USG5")) Or Not IsDBNull(dr.Item("ANC_USG6")) Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td>")
                    strBuilder.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                    strBuilder.AppendLine("<h4>USG<img src='../img/maximize16.png' border='0'   class='DocMaximize FLR' title='Maximize View'></h4>")
                    strBuilder.AppendLine("<div class='DashContent' style='margin-bottom: 0px;'>")
                    strBuilder.AppendLine("<table id='tblantUSG' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                    ' Each scan row repeats its own null test, and the label comes from the column
                    ' position, not from how many scans are filled. A patient with only the third
                    ' scan stored sees a single row labelled 3.
                    If Not IsDBNull(dr.Item("ANC_USG1")) Then
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td style='width:15%;'>1<sup>st</sup></td>")
                        ' Scan text is written as stored, without HTML encoding.
                        strBuilder.AppendLine("<td style='width:85%;'>" & dr.Item("ANC_USG1") & "</td>")
                        strBuilder.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr.Item("ANC_USG2")) Then
                        strBuilder.AppendLine("<tr>")

                        strBuilder.AppendLine("<td>2<sup>st</sup></td>")
                        strBuilder.AppendLine("<td>" & dr.Item("ANC_USG2") & "</td>")
                        strBuilder.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr.Item("ANC_USG3")) Then
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td>3<sup>st</sup></td>")
                        strBuilder.AppendLine("<td>" & dr.Item("ANC_USG3") & "</td>")
                        strBuilder.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr.Item("ANC_USG4")) Then
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td>4<sup>st</sup></td>")
                        strBuilder.AppendLine("<td>" & dr.Item("ANC_USG4") & "</td>")
                        strBuilder.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr.Item("ANC_USG5")) Then
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td>5<sup>st</sup></td>")
                        strBuilder.AppendLine("<td>" & dr.Item("ANC_USG5") & "</td>")
                        strBuilder.AppendLine("</tr>")
                    End If
                    If Not IsDBNull(dr.Item("ANC_USG6")) Then
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td>6<sup>st</sup></td>")
                        strBuilder.AppendLine("<td>" & dr.Item("ANC_USG6") & "</td>")
                        strBuilder.AppendLine("</tr>")
                    End If
                    strBuilder.AppendLine("</table>")
                    strBuilder.AppendLine("</div>")
                    strBuilder.AppendLine("</div>")
                    strBuilder.AppendLine("</td>")
                    strBuilder.AppendLine("</tr>")
                End If
                ' This row holds the optional Therapeutic Diet box and the counseling table, which
                ' share one cell of the outer table.
                strBuilder.AppendLine("<tr>")
                strBuilder.AppendLine("<td>")
                ' Diet rows go into their own builder first, so the box and its heading can be
                ' written only when at least one diet is ticked.
                Dim strDiet As New System.Text.StringBuilder
                ' ToString turns a null flag into an empty string, so only a stored "Y" adds a
                ' diet row. A value of "N", a null or anything else adds nothing.
                If dr.Item("ANC_NORMALDIET").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2'>Normal Diet</td>")
                    strDiet.AppendLine("</tr>")
                End If
                If dr.Item("ANC_ANTENATALDIET").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2'>Antenatal Diet</td>")
                    strDiet.AppendLine("</tr>")
                End If
                If dr.Item("ANC_POSTNATALDIET").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2' >Post Natal Diet</td>")
                    strDiet.AppendLine("</tr>")
                End If
                If dr.Item("ANC_DIABETICDIET").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2'>Diabetic Diet</td>")
                    strDiet.AppendLine("</tr>")
                End If
                If dr.Item("ANC_PCOSDIET").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2'>PCOS Diet</td>")
                    strDiet.AppendLine("</tr>")
                End If
                If dr.Item("ANC_IRONRICHDIET").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2'>Iron Rich Diet</td>")
                    strDiet.AppendLine("</tr>")
                End If
                If dr.Item("ANC_LOWSODIUM").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2'>Low Sodium</td>")
                    strDiet.AppendLine("</tr>")
                End If
                If dr.Item("ANC_LOWCHOLESTROL").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2'>Low Cholestrol</td>")
                    strDiet.AppendLine("</tr>")
                End If
                If dr.Item("ANC_HIGHPROTEIN").ToString = "Y" Then
                    strDiet.AppendLine("<tr>")
                    strDiet.AppendLine("<td colspan='2'>High Protein Diet</td>")
                    strDiet.AppendLine("</tr>")
                End If
                ' A non-empty strDiet means at least one of the nine diet flags was "Y". Its rows
                ' are then copied into the box as one block.
                If strDiet.ToString <> "" Then
                    strBuilder.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                    strBuilder.AppendLine("<h4>Therapeutic Diet<img src='../img/maximize16.png' border='0'   class='DocMaximize FLR' title='Maximize View'></h4>")
                    strBuilder.AppendLine("<div class='DashContent' style='margin-bottom: 0px;'>")
                    ' The diet table only wraps the rows already built in strDiet; each row spans
                    ' two columns with a single label.
                    strBuilder.AppendLine("<table id='tblantTherapeuticDiet' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                    strBuilder.AppendLine(strDiet.ToString)
                    strBuilder.AppendLine("</table>")
                    ' Only the DashContent div closes here. The TSDashBoard div stays open, so the
                    ' counseling table below lands inside the diet box; it is closed by the
                    ' matching test further down.
                    strBuilder.AppendLine("</div>")
                End If

                ' The counseling table is written whether or not any diet exists. With no diets it
                ' stands alone in the cell, and with diets it sits inside the diet box.
                strBuilder.AppendLine("<table id='tblantConceling' class='TableData  TableDataHover CommonTable' cellspacing='0' cellpadding='5' style='width:100%;'>")
                ' The counseling and follow-up rows each appear only when their column is not
                ' null. Both use the same 15/85 split as the investigation table.
                If Not IsDBNull(dr.Item("ANC_COUNSELING")) Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td style='width:15%;'>Counseling</td>")
                    strBuilder.AppendLine("<td style='width:85%;'>" & dr.Item("ANC_COUNSELING") & "</td>")
                    strBuilder.AppendLine("</tr>")
                End If

                If Not IsDBNull(dr.Item("ANC_FOLLOWUP")) Then
                    strBuilder.AppendLine("<tr>")
                    strBuilder.AppendLine("<td style='width:15%;'>Review/Follow up </td>")
                    strBuilder.AppendLine("<td style='width:85%;'>" & dr.Item("ANC_FOLLOWUP") & "</td>")
                    strBuilder.AppendLine("</tr>")
                End If
                strBuilder.AppendLine("</table>")

                ' This test repeats the earlier one on a builder that has not changed since. The
                ' box's remaining div is therefore closed exactly when it was opened.
                If strDiet.ToString <> "" Then
                    strBuilder.AppendLine("</div>")
                End If

                strBuilder.AppendLine("</td>")
                strBuilder.AppendLine("</tr>")
            End If


            ' The Antenatal Notes box needs a recorded LMP. With a null LMP the whole box is
            ' omitted, including history, examinations, ultrasound, assessment and discussion
            ' topics, though the gynaecology section still appears.
            If dtNotes IsNot Nothing Then
                If dtNotes.Rows.Count > 0 Then
                    If Not IsDBNull(dtNotes.Rows(0)("LMP")) Then
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td>")
                        Dim dr As DataRow
                        ' dr is a new local bound to the same first notes row used by the remarks
                        ' block above.
                        dr = dtNotes.Rows(0)
                        strBuilder.AppendLine("<div class='TSDashBoard ThirtyPerW LGBorder  W98'>")
                        strBuilder.AppendLine("<h4>Antenatal Notes<img src='../img/maximize16.png' border='0' class='DocMaximize FLR' title='Maximize View'></h4>")
                        strBuilder.AppendLine("<div class='DashContent' style='margin-bottom: 0px;'>")

                        ' The notes table uses four columns: label, value, label, value.
                        ' Single-value rows give the value colspan 3 so it spans the rest of the
                        ' row, and section headings span all four.
                        strBuilder.AppendLine("<table  class=' clsantentaldata TableData  TableDataHover' style='width:100%;' id='tblAntenatal' cellspacing='0' cellpadding='5' >")
                        strBuilder.AppendLine("<tr>")
                        ' Section headings such as History, Physical Exam and Ultrasound are
                        ' full-width rows styled in blue and bold inside the same table, not
                        ' separate tables.
                        strBuilder.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>History</td>")
                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("<tr>")
                        strBuilder.AppendLine("<td style='width:18%;'>LMP</td>")
                        ' LMP is already known to be non-null, so it is always formatted. Each
                        ' value cell starts with a colon, so the text reads label : value.
                        strBuilder.AppendLine("<td  style='width:14%;'>: " & objGenFunc.GetDateString(dr.Item("LMP"), "dd/MM/yyyy") & "</td>")
                        ' When EDD is null, the label and a bare colon are still written. The
                        ' first row therefore always has four cells.
                        If Not IsDBNull(dr.Item("EDD")) Then
                            strBuilder.AppendLine("<td  style='width:16%;'>EDD by date</td>")
                            strBuilder.AppendLine("<td>: " & If(Not IsNothing(dr.Item("EDD")), objGenFunc.GetDateString(dr.Item("EDD"), "dd/MM/yyyy"), dr.Item("EDD")) & "</td>")
                        Else
                            strBuilder.AppendLine("<td  style='width:16%;'>EDD by date</td>")
                            strBuilder.AppendLine("<td>:</td>")
                        End If
                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("<tr>")
                        ' US EDD and revised EDD share the second row and follow the same rule.
                        ' The label always appears, and the date only when one is stored.
                        If Not IsDBNull(dr.Item("US")) Then
                            strBuilder.AppendLine("<td>US EDD</td>")
                            strBuilder.AppendLine("<td>: " & If(Not IsNothing(dr.Item("US")), objGenFunc.GetDateString(dr.Item("US"), "dd/MM/yyyy"), dr.Item("US")) & "</td>")
                        Else
                            strBuilder.AppendLine("<td>US EDD</td>")
                            strBuilder.AppendLine("<td>:</td>")
                        End If
                        If Not IsDBNull(dr.Item("EDD_REVISED")) Then
                            strBuilder.AppendLine("<td>Revised EDD</td>")
                            strBuilder.AppendLine("<td>: " & If(Not IsNothing(dr.Item("EDD_REVISED")), objGenFunc.GetDateString(dr.Item("EDD_REVISED"), "dd/MM/yyyy"), dr.Item("EDD_REVISED")) & "</td>")
                        Else
                            strBuilder.AppendLine("<td>Revised EDD</td>")
                            strBuilder.AppendLine("<td>:</td>")
                        End If
                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("<tr class='clsNewFormat'>")
                        strBuilder.AppendLine("<td>Menarche Year</td>")
                        ' Menarche and marital years are written as stored, with no null test, and
                        ' share one row.
                        strBuilder.AppendLine("<td>: " & dr.Item("ANN_MENARCH") & "</td>")

                        strBuilder.AppendLine("<td>Marital Year</td>")
                        strBuilder.AppendLine("<td>: " & dr.Item("ANN_MARITAL") & "</td>")
                        strBuilder.AppendLine("</tr>")
                        ' Each history row below appears only when its column is not null, and its
                        ' value spans three columns. Menstrual, marital, family and medical
                        ' histories are HTML-encoded; the other fields are written as stored.
                        If Not IsDBNull(dr.Item("ANC_MENSTRUALHIST")) Then
                            strBuilder.AppendLine("<tr  class='clsNewFormat'>")
                            strBuilder.AppendLine("<td>Menstrual History</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & System.Web.HttpUtility.HtmlEncode(dr.Item("ANC_MENSTRUALHIST").ToString) & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If

                        If Not IsDBNull(dr.Item("ANC_MARITALHIST")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Marital History</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & System.Web.HttpUtility.HtmlEncode(dr.Item("ANC_MARITALHIST").ToString) & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_INFERTTREATMENT")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Treatment Infertility</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_INFERTTREATMENT") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_PASTSURGICAL")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Past Surgical</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_PASTSURGICAL") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_FAMILYHIST")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Family History</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & System.Web.HttpUtility.HtmlEncode(dr.Item("ANC_FAMILYHIST").ToString) & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_CONGENITAL")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Congenital Anomalis - Genetic disorders</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_CONGENITAL") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_ALLERGIES")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Allergies</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_ALLERGIES") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        ' The blood group is shown by its alias. All groups are loaded with empty
                        ' filters, and the row whose BG_CODE equals the stored code is picked. A
                        ' code with no match leaves the row out.
                        If Not IsDBNull(dr.Item("BG_CODE")) Then
                            Dim objbloodgrp As BloodBankBLL = New BloodBankBLL
                            Dim dtgrp As DataTable = New DataTable
                            dtgrp = objbloodgrp.GetBloodGroups("", "")
                            ' The same Select filter runs twice: once to test for a match and once
                            ' to copy the matches into a table. For a stored code of 3 the filter
                            ' reads BG_CODE='3', and only the first match's alias is shown.
                            If dtgrp.Select("BG_CODE='" & dr.Item("BG_CODE") & "'", "").Length > 0 Then
                                dtgrp = dtgrp.Select("BG_CODE='" & dr.Item("BG_CODE") & "'", "").CopyToDataTable
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Blood Group</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dtgrp.Rows(0).Item("BGC_Alias").ToString & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                        End If
                        ' Previous cycles uses the same null-gated, full-width layout as the other
                        ' history rows.
                        If Not IsDBNull(dr.Item("LMP_CYCLE")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Previous cycles</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("LMP_CYCLE") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        ' Gravida and para share one row. The <tr> is always written, so the row
                        ' is empty when both are null and has two cells when one is null.
                        strBuilder.AppendLine("<tr>")
                        If Not IsDBNull(dr.Item("GRAVIDA")) Then
                            strBuilder.AppendLine("<td>Gravida</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("GRAVIDA") & "</td>")
                        End If
                        If Not IsDBNull(dr.Item("para")) Then
                            strBuilder.AppendLine("<td>Para</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("para") & "</td>")
                        End If
                        strBuilder.AppendLine("</tr>")
                        strBuilder.AppendLine("<tr>")
                        ' Live births with abortions, then ectopics with stillbirths, follow the
                        ' same two-per-row layout. Each pair of cells is shown only when its
                        ' column is not null.
                        If Not IsDBNull(dr.Item("TOT_LIVE_BIRTH")) Then
                            strBuilder.AppendLine("<td>Total live births</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("TOT_LIVE_BIRTH") & "</td>")
                        End If
                        If Not IsDBNull(dr.Item("TOT_ABORTION")) Then
                            strBuilder.AppendLine("<td>Total abortions</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("TOT_ABORTION") & " </td>")
                        End If
                        strBuilder.AppendLine("</tr>")

                        strBuilder.AppendLine("<tr>")
                        If Not IsDBNull(dr.Item("TOT_ECTOPIC")) Then
                            strBuilder.AppendLine("<td>Total ectopic</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("TOT_ECTOPIC") & "</td>")
                        End If
                        If Not IsDBNull(dr.Item("TOT_STILLBIRTH")) Then
                            strBuilder.AppendLine("<td>Total stillbirths</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("TOT_STILLBIRTH") & " </td>")
                        End If
                        strBuilder.AppendLine("</tr>")

                        strBuilder.AppendLine("<tr>")
                        ' Neonatal deaths, heaviest and lowest birth weight, and total pregnancies
                        ' also hide a stored zero. So 0 neonatal deaths shows nothing, while 2
                        ' shows the row.
                        If Not IsDBNull(dr.Item("TOT_NEONATAL_DEATH")) AndAlso dr.Item("TOT_NEONATAL_DEATH") <> 0 Then
                            strBuilder.AppendLine("<td>Total neonatal deaths</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("TOT_NEONATAL_DEATH") & "</td>")
                        End If
                        If Not IsDBNull(dr.Item("HEAVY_BIRTH_WEIGHT")) AndAlso dr.Item("HEAVY_BIRTH_WEIGHT") <> 0 Then
                            strBuilder.AppendLine("<td>Heaviest birth weight</td>")
                            ' The kg unit is appended to the stored number, so 3.4 is shown as
                            ' 3.4kg. The lowest birth weight below is shown the same way.
                            strBuilder.AppendLine("<td>: " & dr.Item("HEAVY_BIRTH_WEIGHT") & "kg</td>")
                        End If
                        strBuilder.AppendLine("</tr>")

                        strBuilder.AppendLine("<tr>")
                        If Not IsDBNull(dr.Item("TOT_PREGNANCY")) AndAlso dr.Item("TOT_PREGNANCY") <> 0 Then
                            strBuilder.AppendLine("<td>Total pregnancies</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("TOT_PREGNANCY") & "</td>")
                        End If

                        If Not IsDBNull(dr.Item("LOW_BIRTH_WEIGHT")) AndAlso dr.Item("LOW_BIRTH_WEIGHT") <> 0 Then
                            strBuilder.AppendLine("<td>Lowest birth weight</td>")
                            strBuilder.AppendLine("<td>: " & dr.Item("LOW_BIRTH_WEIGHT") & "kg</td>")
                        End If
                        strBuilder.AppendLine("</tr>")

                        ' Medical history is encoded like the other long free-text histories. The
                        ' anaemia, UTI, TORCH, others, micturition, bowels, flow and dysmenorrhoea
                        ' rows that follow are written as stored.
                        If Not IsDBNull(dr.Item("ANC_MEDICALHIST")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Medical History</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & System.Web.HttpUtility.HtmlEncode(dr.Item("ANC_MEDICALHIST").ToString) & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_AANEMIA")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Anaemia</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_AANEMIA") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_UTI")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>UTI</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_UTI") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_TORCHINFEC")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>TORCH Infections</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_TORCHINFEC") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("ANC_OTHERS")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Others</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_OTHERS") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("MICTURITION")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Micturition</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("MICTURITION") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("bowels")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Bowels</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("bowels") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("FLOW")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Flow</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("FLOW") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("DYMENO")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Dysmenorrhoea</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DYMENO") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        ' The bleeding flags map "Y" to Yes and any other non-null value, such as
                        ' "N", to No. A null flag leaves the row out.
                        If Not IsDBNull(dr.Item("IMB")) Then
                            strBuilder.AppendLine("<tr class='clsNewFormat'>")
                            strBuilder.AppendLine("<td>Inter Menstrual Bleeding</td>")
                            If dr.Item("IMB") = "Y" Then
                                strBuilder.AppendLine("<td colspan='3'>: Yes</td>")
                            Else
                                strBuilder.AppendLine("<td colspan='3'>: No</td>")
                            End If
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PCB")) Then
                            strBuilder.AppendLine("<tr class='clsNewFormat'>")
                            strBuilder.AppendLine("<td>Post Coital Bleeding</td>")
                            If dr.Item("PCB") = "Y" Then
                                strBuilder.AppendLine("<td colspan='3'>: Yes</td>")
                            Else
                                strBuilder.AppendLine("<td colspan='3'>: No</td>")
                            End If
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PMB")) Then
                            strBuilder.AppendLine("<tr class='clsNewFormat'>")
                            strBuilder.AppendLine("<td>Post Menopausal Bleeding</td>")
                            If dr.Item("PMB") = "Y" Then
                                strBuilder.AppendLine("<td colspan='3'>: Yes</td>")
                            Else
                                strBuilder.AppendLine("<td colspan='3'>: No</td>")
                            End If
                            strBuilder.AppendLine("</tr>")
                        End If
                        ' bool is reused as a has-content flag for three sub-sections in turn:
                        ' ultrasound, the 36-week assessment and discussion topics. It is reset to
                        ' False before each one, so one section's result cannot carry into the
                        ' next.
                        Dim bool As Boolean = False
                        strBuilder.AppendLine("<tr>")
                        ' The Physical Exam heading is written unconditionally, so it appears even
                        ' when no examination flag is set.
                        strBuilder.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>Physical Exam</td>")
                        strBuilder.AppendLine("</tr>")
                        ' The examination date is written as stored, not through GetDateString, so
                        ' its text follows the value's default string form.
                        If Not IsDBNull(dr.Item("AND_PHYEXAMDATE")) Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Physical Examination Date</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("AND_PHYEXAMDATE") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        ' An examination row appears only when its flag is "Y", and it then shows
                        ' the matching _REM remarks column. A flag of "N" or null hides the row
                        ' even when remarks were stored.
                        If Not IsDBNull(dr.Item("PE_HEAD")) AndAlso dr.Item("PE_HEAD") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Head/Neck/Thyroid</td>")
                            strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("PE_HEAD_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_ENT")) AndAlso dr.Item("PE_ENT") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>ENT</td>")
                            strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("PE_ENT_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_TEETH")) AndAlso dr.Item("PE_TEETH") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Teeth</td>")
                            strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("PE_TEETH_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_BREAST")) AndAlso dr.Item("PE_BREAST") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Breast/Nipple</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("PE_BREAST_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_RESP")) AndAlso dr.Item("PE_RESP") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Respiratory System</td>")
                            strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("PE_RESP_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_ABDOMEN")) AndAlso dr.Item("PE_ABDOMEN") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Abdomen</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("PE_ABDOMEN_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        ' The row labelled CVS is driven by the PE_CYTOLOGY flag and its remarks
                        ' column.
                        If Not IsDBNull(dr.Item("PE_CYTOLOGY")) AndAlso dr.Item("PE_CYTOLOGY") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>CVS</td>")
                            strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("PE_CYTOLOGY_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_NEURO")) AndAlso dr.Item("PE_NEURO") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Neurology</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("PE_NEURO_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_HEART")) AndAlso dr.Item("PE_HEART") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Heart/Vascular</td>")
                            strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("PE_HEART_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        ' The Pelvic Examination heading is always written, like Physical Exam.
                        ' Its rows use the same flag-plus-remarks rule.
                        strBuilder.AppendLine("<tr class='clsNewFormat'>")
                        strBuilder.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>Pelvic Examination</td>")
                        strBuilder.AppendLine("</tr>")
                        ' The row labelled Vulva reads the PE_PELVIS flag and remarks.
                        If Not IsDBNull(dr.Item("PE_PELVIS")) AndAlso dr.Item("PE_PELVIS") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Vulva</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("PE_PELVIS_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_VAGINA")) AndAlso dr.Item("PE_VAGINA") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Vagina</td>")
                            strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("PE_VAGINA_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_FORNICES")) AndAlso dr.Item("PE_FORNICES") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Fornices</td>")
                            strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("PE_FORNICES_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_UTERUS")) AndAlso dr.Item("PE_UTERUS") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Uterus</td>")
                            strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("PE_UTERUS_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_CERVIX")) AndAlso dr.Item("PE_CERVIX") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Cervix</td>")
                            strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("PE_CERVIX_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        If Not IsDBNull(dr.Item("PE_ADNEXA")) AndAlso dr.Item("PE_ADNEXA") = "Y" Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td>Adnexa</td>")
                            strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("PE_ADNEXA_REM") & "</td>")
                            strBuilder.AppendLine("</tr>")
                        End If
                        ''Ultra Sound Elements'''
                        bool = False
                        ' The ultrasound heading appears when any of twenty-three ultrasound
                        ' columns is not null. This list and the rows below must name the same
                        ' columns, or a heading can appear with no rows, or rows with no heading.
                        If Not IsDBNull(dr.Item("US_DATE")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_GESTAGE")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_AMNOFLUID")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_PRESENTATION")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("ANC_MATURITY")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_PLASANTA")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_BPD")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_FL")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_AC")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_EFW")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_CRL")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_PL")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_GS")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_YS")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_NT")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_HC")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_AFI")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_FH")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("ANC_DOPPLER")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("ANC_RATIO")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("ANC_ECTOPIC")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_COMMENTS")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("US_GENDER")) Then
                            bool = True
                        End If
                        ' Inside the section, each of the twenty-three columns repeats its own
                        ' null test, in the same order as the checks above.
                        If bool = True Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>Ultra Sound</td>")
                            strBuilder.AppendLine("</tr>")
                            If Not IsDBNull(dr.Item("US_DATE")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Ultra Sound Date</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_DATE") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_GESTAGE")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Gest age</td>")
                                ' Gestational age joins three columns with spaces and a fixed Days
                                ' suffix. Values 12, Weeks and 3 produce ": 12 Weeks 3 Days". Only
                                ' US_GESTAGE is tested for null.
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_GESTAGE") & " " & dr.Item("US_AGEDURATION") & " " & dr.Item("US_GESTAGEDAYS") & " Days</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_AMNOFLUID")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Amnotic fluid</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_AMNOFLUID") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_PRESENTATION")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Presentations</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_PRESENTATION") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("ANC_MATURITY")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Maturity</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_MATURITY") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_PLASANTA")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Placenta</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_PLASANTA") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_BPD")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>BPD</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_BPD") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_FL")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>FL</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_FL") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_AC")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>AC</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_AC") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_EFW")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>EFW</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_EFW") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_CRL")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>CRL</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_CRL") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_PL")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>PL</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_PL") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_GS")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>GS</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_GS") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_YS")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>YS</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_YS") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_NT")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>NT</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_NT") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_HC")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>HC</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_HC") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_AFI")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>AFI</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_AFI") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_FH")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>FH</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("US_FH") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("ANC_DOPPLER")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Doppler</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_DOPPLER") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("ANC_RATIO")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Ratio's</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_RATIO") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("ANC_ECTOPIC")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Ectopic</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("ANC_ECTOPIC") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_COMMENTS")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Comments</td>")
                                ' Ultrasound comments are HTML-encoded and wrap within the cell.
                                ' The gender description below uses the same wrap styles but is
                                ' written as stored.
                                strBuilder.AppendLine("<td colspan='3' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>: " & System.Web.HttpUtility.HtmlEncode(dr.Item("US_COMMENTS").ToString) & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("US_GENDER")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Gender Description</td>")
                                strBuilder.AppendLine("<td colspan='3' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>: " & dr.Item("US_GENDER") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                        End If
                        ' The 36-week assessment heading needs at least one of four columns to be
                        ' non-null: the assessment code, the pelvic assessment date, the antenatal
                        ' notes or genetic counselling.
                        bool = False
                        If Not IsDBNull(dr.Item("DA_ASSESS")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("AND_PELVICASESDATE")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("DA_ANTENOTES")) Then
                            bool = True
                        End If
                        If Not IsDBNull(dr.Item("DA_GENETIC")) Then
                            bool = True
                        End If
                        If bool = True Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>36 Weeks Delivery Assessment</td>")
                            strBuilder.AppendLine("</tr>")
                            If Not IsDBNull(dr.Item("DA_ASSESS")) Then
                                Dim strtype As String = ""
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>36-37 weeks delivery assessment</td>")
                                ' The assessment code maps S to Expect SVD, T to Trial of labour
                                ' and E to Elective-CS. Every other non-null code, whatever its
                                ' value, shows Repeat-CS.
                                If dr.Item("DA_ASSESS") = "S" Then
                                    strtype = "Expect SVD"
                                ElseIf dr.Item("DA_ASSESS") = "T" Then
                                    strtype = "Trial of labour"
                                ElseIf dr.Item("DA_ASSESS") = "E" Then
                                    strtype = "Elective-CS"
                                Else
                                    strtype = "Repeat-CS"

                                End If
                                strBuilder.AppendLine("<td colspan='3'>: " & strtype & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If

                            ' The pelvic assessment date is written as stored, like the
                            ' examination and ultrasound dates, rather than through GetDateString.
                            If Not IsDBNull(dr.Item("AND_PELVICASESDATE")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Pelvic assesssment date</td>")
                                strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("AND_PELVICASESDATE") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("DA_ANTENOTES")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Antenatal Notes</td>")
                                ' The notes and genetic counselling values are written as stored.
                                ' They use the wrapping styles so long text stays inside the cell.
                                strBuilder.AppendLine("<td colspan='3' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>: " & dr.Item("DA_ANTENOTES") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                            If Not IsDBNull(dr.Item("DA_GENETIC")) Then
                                strBuilder.AppendLine("<tr>")
                                strBuilder.AppendLine("<td>Genetic Counselling</td>")
                                strBuilder.AppendLine("<td colspan='3' style='word-wrap: break-word; text-overflow: ellipsis;white-space: pre-wrap;word-break: break-all;'>: " & dr.Item("DA_GENETIC") & "</td>")
                                strBuilder.AppendLine("</tr>")
                            End If
                        End If
                        ' Discussion topics use a stricter test than ultrasound: a topic counts
                        ' only when its flag is exactly "Y", so a non-null "N" does not raise the
                        ' heading.
                        bool = False
                        ' Twenty-five flags are checked here, and the display block below checks
                        ' the same twenty-five in the same order. Both lists must change together.
                        If Not IsDBNull(dr.Item("DT_SMOKE")) Then
                            If dr.Item("DT_SMOKE") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_ALCOHOL")) Then
                            If dr.Item("DT_ALCOHOL") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_DRUG")) Then
                            If dr.Item("DT_DRUG") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_WORKPLAN")) Then
                            If dr.Item("DT_WORKPLAN") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_EXERCISE")) Then
                            If dr.Item("DT_EXERCISE") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_COITUS")) Then
                            If dr.Item("DT_COITUS") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_REST")) Then
                            If dr.Item("DT_REST") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_TRAVEL")) Then
                            If dr.Item("DT_TRAVEL") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_PREMATURE")) Then
                            If dr.Item("DT_PREMATURE") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_PREGNANCY")) Then
                            If dr.Item("DT_PREGNANCY") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_PRENATAL")) Then
                            If dr.Item("DT_PRENATAL") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_DENTAL")) Then
                            If dr.Item("DT_DENTAL") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("ANC_RSKJVD")) Then
                            If dr.Item("ANC_RSKJVD") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_BREASTFEED")) Then
                            If dr.Item("DT_BREASTFEED") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_NUTRITION")) Then
                            If dr.Item("DT_NUTRITION") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_DIET")) Then
                            If dr.Item("DT_DIET") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_BREASTCARE")) Then
                            If dr.Item("DT_BREASTCARE") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_FMCOUNTS")) Then
                            If dr.Item("DT_FMCOUNTS") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_PAINRELIEF")) Then
                            If dr.Item("DT_PAINRELIEF") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_DELIVERYTYPE")) Then
                            If dr.Item("DT_DELIVERYTYPE") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_LABOURSUPP")) Then
                            If dr.Item("DT_LABOURSUPP") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_EARLYDISCHARGE")) Then
                            If dr.Item("DT_EARLYDISCHARGE") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_CIRCUMREM")) Then
                            If dr.Item("DT_CIRCUMREM") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("DT_ROOM")) Then
                            If dr.Item("DT_ROOM") = "Y" Then
                                bool = True
                            End If
                        End If
                        If Not IsDBNull(dr.Item("ANC_DTOTHER")) Then
                            If dr.Item("ANC_DTOTHER") = "Y" Then
                                bool = True
                            End If
                        End If
                        ' Inside the block, each topic row repeats its own "Y" test and shows that
                        ' topic's remark column. For most topics the remark column is the flag's
                        ' name with REM appended.
                        If bool = True Then
                            strBuilder.AppendLine("<tr>")
                            strBuilder.AppendLine("<td colspan='4' style='color: #2196f3; font-size: larger;font-weight: bold;'>Discussion Topics</td>")
                            strBuilder.AppendLine("</tr>")
                            ' The null test comes first so the "Y" comparison is never evaluated
                            ' on a DBNull value.
                            If Not IsDBNull(dr.Item("DT_SMOKE")) Then
                                If dr.Item("DT_SMOKE") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Smoking</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_SMOKEREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_ALCOHOL")) Then
                                If dr.Item("DT_ALCOHOL") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Alcohol</td>")
                                    strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("DT_ALCOHOLREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_DRUG")) Then
                                If dr.Item("DT_DRUG") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Drug use</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_DRUGREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_WORKPLAN")) Then
                                If dr.Item("DT_WORKPLAN") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Work plan</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_WORKPLANREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_EXERCISE")) Then
                                If dr.Item("DT_EXERCISE") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Exercise</td>")
                                    strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("DT_EXERCISEREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_COITUS")) Then
                                If dr.Item("DT_COITUS") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Coitus</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_COITUSREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_REST")) Then
                                If dr.Item("DT_REST") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Rest</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_RESTREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_TRAVEL")) Then
                                If dr.Item("DT_TRAVEL") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Travel</td>")
                                    strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("DT_TRAVELREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_PREMATURE")) Then
                                If dr.Item("DT_PREMATURE") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Premature labour</td>")
                                    strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("DT_PREMATUREREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_PREGNANCY")) Then
                                If dr.Item("DT_PREGNANCY") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Pregnancy Complications</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_PREGNANCYREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_PRENATAL")) Then
                                If dr.Item("DT_PRENATAL") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Prenatal classes</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_PRENATALREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_DENTAL")) Then
                                If dr.Item("DT_DENTAL") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Dental care</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_DENTALREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("ANC_RSKJVD")) Then
                                If dr.Item("ANC_RSKJVD") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Risk of IVD</td>")
                                    strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("ANC_RSKJVDREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_BREASTFEED")) Then
                                If dr.Item("DT_BREASTFEED") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Breast feeding</td>")
                                    strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("DT_BREASTFEEDREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_NUTRITION")) Then
                                If dr.Item("DT_NUTRITION") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Nutrition</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_NUTRITIONREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_DIET")) Then
                                If dr.Item("DT_DIET") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Diet</td>")

                                    strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("DT_DIETREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_BREASTCARE")) Then
                                If dr.Item("DT_BREASTCARE") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Breast care</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_BREASTCAREREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_FMCOUNTS")) Then
                                If dr.Item("DT_FMCOUNTS") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>FM Counts</td>")
                                    strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("DT_FMCOUNTSREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_PAINRELIEF")) Then
                                If dr.Item("DT_PAINRELIEF") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Pain relief</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_PAINRELIEFREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_DELIVERYTYPE")) Then
                                If dr.Item("DT_DELIVERYTYPE") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Delivery type</td>")
                                    strBuilder.AppendLine("<td colspan='3'> :" & dr.Item("DT_DELIVERYTYPEREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_LABOURSUPP")) Then
                                If dr.Item("DT_LABOURSUPP") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Labour support</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_LABOURSUPPREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_EARLYDISCHARGE")) Then
                                If dr.Item("DT_EARLYDISCHARGE") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Early discharge</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_EARLYDISCHARGEREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_CIRCUMREM")) Then
                                If dr.Item("DT_CIRCUMREM") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Circumcision</td>")
                                    strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("DT_CIRCUMREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("DT_ROOM")) Then
                                If dr.Item("DT_ROOM") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Room -in</td>")
                                    strBuilder.AppendLine("<td colspan='3'>: " & dr.Item("DT_ROOMREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                            If Not IsDBNull(dr.Item("ANC_DTOTHER")) Then
                                If dr.Item("ANC_DTOTHER") = "Y" Then
                                    strBuilder.AppendLine("<tr>")
                                    strBuilder.AppendLine("<td>Others</td>")
                                    strBuilder.AppendLine("<td colspan='3'>:" & dr.Item("ANC_DTOTHERSREM") & "</td>")
                                    strBuilder.AppendLine("</tr>")
                                End If
                            End If
                        End If
                        ' These tags close the notes table, the DashContent and TSDashBoard divs,
                        ' the cell and the row, which ends the Antenatal Notes box.
                        strBuilder.AppendLine("</table>")

                        strBuilder.AppendLine("</div>")

                        strBuilder.AppendLine("</div>")
                        strBuilder.AppendLine("</td>")
                        strBuilder.AppendLine("</tr>")
                    End If
                End If
            End If
            ' The gynaecology section depends only on the notes having rows, not on LMP. It can
            ' therefore appear even when the Antenatal Notes box was skipped.
            If dtNotes IsNot Nothing Then
                If dtNotes.Rows.Count > 0 Then
                    Dim dr As DataRow
                    dr = dtNotes.Rows(0)
                    ' The section is assembled in a plain string and appended once at the end. The
                    ' leading spaces inside the literals only indent the generated HTML and do not
                    ' affect layout.
                    Dim GynaeStr As String = ""
                    GynaeStr += "<tr>"
                    GynaeStr += "<td>"
                    ' The GYNAECOLOGY title is a SubText div rather than the h4 and maximize image
                    ' the other boxes use.
                    GynaeStr += "                       <div class='SubText'>"
                    GynaeStr += "                           GYNAECOLOGY</div>"
                    GynaeStr += "  <div id='divGynaecologyant' style='width: 100%; padding: 10px; box-sizing: border-box;color: black;'>"
                    GynaeStr += "                  <table style='width: 100%;'>"
                    ' Text rows use ToString.Trim, so a null, empty or whitespace-only value
                    ' leaves the row out.
                    If dr.Item("ANC_GYNBREAST").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Breast"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNBREAST").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNPERABDOMEN").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Per Abdomen"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNPERABDOMEN").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNSUI").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              SUI"
                        GynaeStr += "                          </td>"
                        ' SUI maps A to Absent and P to Present. Any other non-blank code still
                        ' shows the row, but with an empty value cell.
                        GynaeStr += "                          <td>" & IIf(dr.Item("ANC_GYNSUI").ToString = "A", "Absent", IIf(dr.Item("ANC_GYNSUI").ToString = "P", "Present", "")) & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNVULVA").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Vulva"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNVULVA").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNVAGINA").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Vagina"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNVAGINA").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNSPECULAUM").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Per Speculum"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNSPECULAUM").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNVIGINALEXAM").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Per Vaginal Examination"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNVIGINALEXAM").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNFORCINES").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Forcines"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNFORCINES").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNDIAGNOSIS").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Diagnosis"
                        GynaeStr += "                          </td>"
                        ' Diagnosis and special comments are HTML-encoded. The other gynaecology
                        ' text rows are written as stored.
                        GynaeStr += "                          <td>" & System.Web.HttpUtility.HtmlEncode(dr.Item("ANC_GYNDIAGNOSIS").ToString) & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNSPCOMMENTS").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Special Comments"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & System.Web.HttpUtility.HtmlEncode(dr.Item("ANC_GYNSPCOMMENTS").ToString) & "</td>"
                        GynaeStr += "                      </tr>"
                    End If

                    If dr.Item("ANC_GYNADVICE").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Advice"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNADVICE").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    If dr.Item("ANC_GYNFOLLOWUP").ToString.Trim <> "" Then
                        GynaeStr += "                      <tr>"
                        GynaeStr += "                          <td>"
                        GynaeStr += "                              Follow up"
                        GynaeStr += "                          </td>"
                        GynaeStr += "                          <td>" & dr.Item("ANC_GYNFOLLOWUP").ToString & "</td>"
                        GynaeStr += "                      </tr>"
                    End If
                    ' The Nutrition row is always written. When no nutrition flag is "Y", its
                    ' inner table holds one empty row.
                    GynaeStr += "                      <tr>"
                    GynaeStr += "                          <td>"
                    GynaeStr += "                              Nutrition"
                    GynaeStr += "                          </td>"
                    GynaeStr += "                          <td>"
                    GynaeStr += "                                   <table style='width: 100%;' class='CommonTable' cellspacing='0' cellpadding='5'>"
                    GynaeStr += "                                       <tr>"
                    ' Each nutrition flag that is "Y" adds one cell to a single row, so several
                    ' ticked flags appear side by side. DataRow column lookup falls back to a
                    ' case-insensitive match, so mixed-case names such as ANC_GYNUnderWeight
                    ' resolve to columns that differ only in case.
                    If dr.Item("ANC_GYNWELLBUILT").ToString = "Y" Then
                        GynaeStr += "                                           <td style='width: 15%;'> Well Built</td>"
                    End If
                    If dr.Item("ANC_GYNUnderWeight").ToString = "Y" Then
                        GynaeStr += "                                           <td style='width: 15%;'> Under Weight</td>"
                    End If
                    If dr.Item("ANC_GYNOverWeight").ToString = "Y" Then
                        GynaeStr += "                                           <td style='width: 15%;'> Over Weight</td>"
                    End If
                    If dr.Item("ANC_GYNObese").ToString = "Y" Then
                        GynaeStr += "                                           <td style='width: 15%;'> Obese</td>"
                    End If
                    If dr.Item("ANC_GYNMorbidObese").ToString = "Y" Then
                        GynaeStr += "                                           <td style='width: 15%;'> Morbid Obese</td>"
                    End If
                    GynaeStr += "                                       </tr>"
                    GynaeStr += "                                   </table>"
                    GynaeStr += "                          </td>"
                    GynaeStr += "                      </tr>"
                    ' The Therapeutic Diet row follows the same rule with nine diet flags. It
                    ' reads different columns from the diet box in the Obstetrics Remarks section,
                    ' so the two lists are independent.
                    GynaeStr += "                      <tr>"
                    GynaeStr += "                          <td>"
                    GynaeStr += "                              Therapeutic Diet"
                    GynaeStr += "                          </td>"
                    GynaeStr += "                          <td>"
                    GynaeStr += "                                   <table style='width: 100%;' class='CommonTable' cellspacing='0' cellpadding='5'>"
                    GynaeStr += "                                       <tr>"
                    If dr.Item("ANC_GYNNORMALDIET").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'> Normal Diet</td>"
                    End If
                    If dr.Item("ANC_GYNDiabeticDiet").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'> Diabetic Diet</td>"
                    End If
                    If dr.Item("ANC_GYNIronRich").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'> Iron Rich Diet</td>"
                    End If
                    If dr.Item("ANC_GYNRenalDiet").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'> Renal Diet</td>"
                    End If
                    If dr.Item("ANC_GYNHighSodium").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'> High Sodium</td>"
                    End If
                    If dr.Item("ANC_GYNHighProtein").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'>High Protein Diet</td>"
                    End If ''ANC_GYNLowFatLow Cholestrol Diet'ANC_GYNLowPurine',ANC_GYNPCODiet'
                    ' The low fat and low purine flags add separate cells, so a patient marked for
                    ' both shows two entries next to each other.
                    If dr.Item("ANC_GYNLowFat").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'> Low Fat Low Cholestrol Diet</td>"
                    End If
                    If dr.Item("ANC_GYNLowPurine").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'>Low Purine Diet</td>"
                    End If
                    If dr.Item("ANC_GYNPCODiet").ToString = "Y" Then
                        GynaeStr += "                                           <td style='padding-right:5px;'> PCOS Diet</td>"
                    End If
                    GynaeStr += "                                       </tr>"
                    GynaeStr += "                                   </table>"
                    GynaeStr += "                          </td>"
                    GynaeStr += "                      </tr>"
                    GynaeStr += "                  </table>"
                    GynaeStr += "              </div>"
                    GynaeStr += "</td>"
                    GynaeStr += "</tr>"
                    ' The finished gynaecology string is appended as a single row of the outer
                    ' table.
                    strBuilder.AppendLine(GynaeStr)
                End If
            End If
            ' The outer table is closed only when it was opened. The dt test also applies, and dt
            ' refers to the last table loaded into it.
            If dt IsNot Nothing Then
                If blnOuterTable Then
                    strBuilder.AppendLine("</table>")
                End If
            End If
            ' The whole fragment is produced by one ToString call and returned. Nothing is kept
            ' between calls, so each call reloads every source.
            Dim strSummary As String
            strSummary = strBuilder.ToString()
            Return strSummary
        Catch ex As Exception
            ' The log line records the method name, the exception message and the current
            ' request's raw URL. Logging therefore expects to run inside an HTTP request.
            objGenFunction.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl)

            ' Any failure discards everything built so far and returns an empty string. That is
            ' the same value returned when no section had data, so callers cannot tell the two
            ' cases apart.
            Return ""
        End Try
    End Function
#End Region

End Class
