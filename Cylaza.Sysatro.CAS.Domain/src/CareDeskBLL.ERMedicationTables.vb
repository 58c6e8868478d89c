' Builds HTML fragments for a care desk view from three sources: emergency medication orders,
' infusion orders, and nurse assessment text with vitals. The two ER table methods load rows for
' nOpnKey through PrescriptionBLL. Each writes a header row and then one row per record, looking
' up staff codes through UserProfileBLL to get display names. Free-text values are HTML-encoded
' before insertion, and null columns become non-breaking-space cells so each row keeps the
' header's column count. The assessment method combines the first row of a nurse assessment lookup
' with one vitals panel per row rendered by OpConsultBLL, and returns Nothing if any step throws.
Imports System.Data
Imports System.Web.UI.Page
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Text
Imports System.Web

Partial Public Class CareDeskBLL


    ''' <summary>
    ''' Returns the medication table as one HTML string, or an empty string when nOpnKey is zero or
    ''' negative or no rows come back. The ByRef _EntryDate and UserName pass back when the list was
    ''' last edited and a user name. Each is written only when rows exist and its source value is
    ''' non-null; otherwise the caller's values stay as passed in.
    ''' </summary>
    Public Function GetERMedicationsTable(ByVal nOpnKey As Long, Optional ByRef _EntryDate As Date = Nothing, Optional ByRef UserName As String = "") As String
        Dim objPrescriptionBLL As New PrescriptionBLL
        Dim ERMedicationTable As String = ""
        Dim objclsDBFunctions As New ClassDbFunctions
        If nOpnKey > 0 Then
            Dim result As DataTable = New DataTable
            result = objPrescriptionBLL.LoadERMedications(nOpnKey)
            If result.Rows.Count > 0 Then
                ' Compute with an empty filter aggregates over every row and yields DBNull when no
                ' row has an EditTime, which the check below guards. For example, rows edited at
                ' 09:10 and 11:45 set _EntryDate to the 11:45 value.
                Dim maxEditTime As Object = result.Compute("MAX(EditTime)", "")
                If Not IsDBNull(maxEditTime) Then _EntryDate = CType(maxEditTime, DateTime)
                ' UserName is read from the first row as loaded, not from the row holding the
                ' latest EditTime, so the two ByRef outputs can describe different rows.
                If Not IsDBNull(result.Rows(0)("USERNAME")) Then
                    UserName = result.Rows(0)("USERNAME").ToString()
                End If
                ' Header cells are written in the same order as the per-row cells below, so adding
                ' or moving a column means changing both lists together.
                ERMedicationTable = "<table width='100%' class='TableData FS11 TableDataHover' align='center' cellpadding='0' cellspacing='1'>"
                ERMedicationTable = ERMedicationTable + " <tr>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Order Time </th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Medication</th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Schedule Time </th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Dose</th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Unit</th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Route</th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Ordered by</th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Checked by/ ID #</th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Given by RN/ ID#</th>"
                ERMedicationTable = ERMedicationTable + "<th style='text-align: left;' class='TableHead'>Time given</th>"
                ERMedicationTable = ERMedicationTable + "</tr>"
                For Each drRow As DataRow In result.Rows
                    ERMedicationTable = ERMedicationTable + "<tr>"
                    ' The first cell shows EditTime under the Order Time heading. It uses the
                    ' invariant culture and a 12-hour clock, so 14:05:09 prints as 02:05:09 PM
                    ' whatever the server locale.
                    If Not IsDBNull(drRow("EditTime")) Then
                        ERMedicationTable += "<td style='text-align: left;'>" + CType(drRow("EditTime"), Date).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "</td>"
                    Else
                        ' A null column still emits an empty cell so that the row stays aligned
                        ' with the ten header cells.
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(drRow("FullMedicineName")) Then
                        ' vbProperCase capitalises the first letter of each word and lowers the
                        ' rest, so PARACETAMOL 500MG TAB becomes Paracetamol 500mg Tab. Encoding
                        ' is applied after the case change so the produced entities are not
                        ' altered.
                        ERMedicationTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(StrConv(drRow("FullMedicineName").ToString(), vbProperCase)) + "</td>"
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If
                    ' OrderTime fills the Schedule Time column and is written as its stored text,
                    ' not reformatted the way EditTime is.
                    If Not IsDBNull(drRow("OrderTime")) Then
                        ERMedicationTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("OrderTime").ToString()) + "</td>"
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(drRow("Dosage")) Then
                        ERMedicationTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("Dosage").ToString()) + "</td>"
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(drRow("UOM")) Then
                        ERMedicationTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("UOM").ToString()) + "</td>"
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(drRow("Route")) Then
                        ERMedicationTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("Route").ToString()) + "</td>"
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(drRow("OrderedDoc")) Then
                        ERMedicationTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(StrConv(drRow("OrderedDoc").ToString(), vbProperCase)) + "</td>"
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If

                    ' CheckedBy and GivenBy hold user codes rather than names, so each one is
                    ' looked up through this per-row UserProfileBLL to get a display name.
                    Dim objUserProfileBLL As New UserProfileBLL
                    Dim result_UserProfile As New DataTable
                    If Not IsDBNull(drRow("CheckedBy")) Then
                        ' The code is trimmed and each single quote doubled before it is placed
                        ' inside the quoted filter, so AB'C becomes 'AB''C'. Only the first
                        ' matching profile's UserName is shown, and no match gives an empty cell.
                        result_UserProfile = objUserProfileBLL.GetDatatable("A.US_CODE = '" & drRow("CheckedBy").ToString().Trim().Replace("'", "''") & "'")
                        If result_UserProfile.Rows.Count > 0 Then
                            ERMedicationTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(result_UserProfile.Rows(0)("UserName").ToString()) + "</td>"
                        Else
                            ERMedicationTable += "<td>&nbsp;</td>"
                        End If
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If

                    ' The same lookup is repeated for GivenBy, reusing result_UserProfile; its
                    ' order after CheckedBy matches the Checked by then Given by headings.
                    If Not IsDBNull(drRow("GivenBy")) Then
                        result_UserProfile = objUserProfileBLL.GetDatatable("A.US_CODE = '" & drRow("GivenBy").ToString().Trim().Replace("'", "''") & "'")
                        If result_UserProfile.Rows.Count > 0 Then
                            ERMedicationTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(result_UserProfile.Rows(0)("UserName").ToString()) + "</td>"
                        Else
                            ERMedicationTable += "<td>&nbsp;</td>"
                        End If
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(drRow("GivenTime")) Then
                        ' The null check must come first because CStr on DBNull throws rather than
                        ' returning an empty string.
                        ERMedicationTable = ERMedicationTable & "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(CStr(drRow("GivenTime"))) & "</td>"
                    Else
                        ERMedicationTable += "<td>&nbsp;</td>"
                    End If
                    ERMedicationTable = ERMedicationTable + "</tr>"

                Next
                ' The closing tag is reached only when rows exist, so the result is either an
                ' empty string or a complete table.
                ERMedicationTable = ERMedicationTable + "</table>"
            End If
        End If
        Return ERMedicationTable
    End Function
    ''' <summary>
    ''' Builds the infusion table the same way from LoadERInfusions, with ten infusion columns. It
    ''' returns an empty string when nOpnKey is zero or negative or no rows come back.
    ''' </summary>
    Public Function GetERInfusionTable(ByVal nOpnKey As Long, Optional ByRef _EntryDate As Date = Nothing, Optional ByRef UserName As String = "") As String
        Dim objPrescriptionBLL As New PrescriptionBLL
        Dim ERInfusionTable As String = ""
        Dim objclsDBFunctions As New ClassDbFunctions
        If nOpnKey > 0 Then
            Dim result As DataTable = New DataTable
            result = objPrescriptionBLL.LoadERInfusions(nOpnKey)
            If result.Rows.Count > 0 Then

                ERInfusionTable = "<table width='100%' class='TableData FS11 TableDataHover' align='center' cellpadding='0' cellspacing='1'>"
                ERInfusionTable = ERInfusionTable + " <tr>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>Order Time</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>Fluid Type</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>Schedule Time</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>INF. Time</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>Additives</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>Doctor</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>Start Time</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>End Time</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>Given by</th>"
                ERInfusionTable = ERInfusionTable + "<th style='text-align: left;' class='TableHead'>Reviewed By</th>"
                ERInfusionTable = ERInfusionTable + "</tr>"
                For Each drRow As DataRow In result.Rows
                    ERInfusionTable = ERInfusionTable + "<tr>"
                    If Not IsDBNull(drRow("EditTime")) Then
                        ' EditTime goes under the Order Time heading with the same invariant
                        ' 12-hour format as the medication table.
                        ERInfusionTable += "<td style='text-align: left;'>" + CType(drRow("EditTime"), Date).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "</td>"
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If

                    ' FluidName and, below, OrderedDRName are encoded but not proper-cased, unlike
                    ' the medicine and doctor names in the medication table.
                    If Not IsDBNull(drRow("FluidName")) Then
                        ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("FluidName").ToString()) + "</td>"
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If

                    ' OrderTime fills the Schedule Time column as stored text.
                    If Not IsDBNull(drRow("OrderTime")) Then
                        ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("OrderTime").ToString()) + "</td>"
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If

                    If Not IsDBNull(drRow("InfTime")) Then
                        ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("InfTime").ToString()) + "</td>"
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(drRow("Additives")) Then
                        ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("Additives").ToString()) + "</td>"
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(drRow("OrderedDRName")) Then
                        ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("OrderedDRName").ToString()) + "</td>"
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If

                    ' StartTime and EndTime are written through ToString as stored, with no date
                    ' formatting.
                    If Not IsDBNull(drRow("StartTime")) Then
                        ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("StartTime").ToString()) + "</td>"
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If

                    If Not IsDBNull(drRow("EndTime")) Then
                        ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(drRow("EndTime").ToString()) + "</td>"
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If

                    Dim objUserProfileBLL As New UserProfileBLL
                    Dim result_UserProfile As New DataTable
                    ' GivenBy is resolved before CheckedBy to match the Given by then Reviewed By
                    ' headings; swapping these blocks would put names under the wrong column.
                    If Not IsDBNull(drRow("GivenBy")) Then
                        ' The user code is trimmed and its quotes doubled before going into the
                        ' quoted filter, as in the medication table; only the first match's
                        ' UserName is used.
                        result_UserProfile = objUserProfileBLL.GetDatatable("A.US_CODE = '" & drRow("GivenBy").ToString().Trim().Replace("'", "''") & "'")
                        If result_UserProfile.Rows.Count > 0 Then
                            ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(result_UserProfile.Rows(0)("UserName").ToString()) + "</td>"
                        Else
                            ERInfusionTable += "<td>&nbsp;</td>"
                        End If
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If

                    If Not IsDBNull(drRow("CheckedBy")) Then
                        result_UserProfile = objUserProfileBLL.GetDatatable("A.US_CODE = '" & drRow("CheckedBy").ToString().Trim().Replace("'", "''") & "'")
                        If result_UserProfile.Rows.Count > 0 Then
                            ERInfusionTable += "<td style='text-align: left;'>" + HttpUtility.HtmlEncode(result_UserProfile.Rows(0)("UserName").ToString()) + "</td>"
                        Else
                            ERInfusionTable += "<td>&nbsp;</td>"
                        End If
                    Else
                        ERInfusionTable += "<td>&nbsp;</td>"
                    End If
                    ERInfusionTable = ERInfusionTable + "</tr>"

                Next
                ERInfusionTable = ERInfusionTable + "</table>"
            End If
        End If
        Return ERInfusionTable
    End Function
    ''' <summary>
    ''' Returns HTML with the nurse assessment block followed by one vitals panel per row of
    ''' _dtvital that yields content. ptno, vsc_slno and docode are passed unchanged to
    ''' GetNurseAssessment. On success the builder is returned, and it may be empty. On any
    ''' exception a fixed message is logged and Nothing is returned, so callers must check for
    ''' Nothing before calling ToString.
    ''' </summary>
    Public Function DrawNurseassessmentclobdata(ByVal _dtvital As DataTable, ByVal ptno As String, ByVal vsc_slno As String, ByVal docode As String) As StringBuilder
        Dim sbHtml As New StringBuilder
        Dim objMigratedDataBLL As New MigratedDataBLL
        Dim dtnursassessment As New DataTable
        Try

            ' Only the first returned row is read below; any further rows are ignored.
            dtnursassessment = objMigratedDataBLL.GetNurseAssessment(ptno, vsc_slno, docode)

            If dtnursassessment.Rows.Count > 0 Then
                ' The heading shows the edit date plus the author when username is present,
                ' and the date alone when only NAD_EDTDATE is present. When NAD_EDTDATE is null,
                ' no heading is written.
                If Not IsDBNull(dtnursassessment.Rows(0)("username")) AndAlso Not IsDBNull(dtnursassessment.Rows(0)("NAD_EDTDATE")) Then
                    sbHtml.AppendLine("<div style='clear:both;'><h3 class='SubText'>" + CDate(dtnursassessment.Rows(0)("NAD_EDTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "<label> By:" + HttpUtility.HtmlEncode(dtnursassessment.Rows(0)("username").ToString()) + " </label></h3></div>")
                ElseIf Not IsDBNull(dtnursassessment.Rows(0)("NAD_EDTDATE")) Then
                    sbHtml.AppendLine("<div style='clear:both;'><h3 class='SubText'>" + CDate(dtnursassessment.Rows(0)("NAD_EDTDATE")).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "</h3></div>")
                End If
                ' The wrapper divs and table open whenever a row exists, even if all six text
                ' columns are null, which yields an empty bordered panel.
                sbHtml.AppendLine("<div class='TSDashBoard SixtyPerW LGBorder LGShadow W98'>")
                sbHtml.AppendLine("<div class='DashContent' style='margin-bottom: 0px;margin-top:10px;' >")
                sbHtml.AppendLine("<table style='width:100%;'>")
                ' Each section is written only when its column is non-null, since CStr on DBNull
                ' would throw. An empty string still prints the section title with a blank line
                ' under it.
                If Not IsDBNull(dtnursassessment.Rows(0)("NAC_CHIEFCOMP")) Then
                    sbHtml.AppendLine("<tr><td class='PrintSubTitle' style='margin-left:0px;'>CHIEF COMPLAINT</td></tr>")
                    sbHtml.AppendLine("<tr><td>" & HttpUtility.HtmlEncode(CStr(dtnursassessment.Rows(0)("NAC_CHIEFCOMP"))) & " </td></tr>")
                End If
                If Not IsDBNull(dtnursassessment.Rows(0)("NAC_NURSINGNOTES")) Then
                    sbHtml.AppendLine("<tr><td class='PrintSubTitle' style='margin-left:0px;'>NURSING NOTES</td></tr>")
                    sbHtml.AppendLine("<tr><td>" & HttpUtility.HtmlEncode(CStr(dtnursassessment.Rows(0)("NAC_NURSINGNOTES"))) & " </td></tr>")
                End If
                If Not IsDBNull(dtnursassessment.Rows(0)("NAC_MEDICATIONHIST")) Then
                    sbHtml.AppendLine("<tr><td class='PrintSubTitle' style='margin-left:0px;'>MEDICATION HISTORY</td></tr>")
                    sbHtml.AppendLine("<tr><td>" & HttpUtility.HtmlEncode(CStr(dtnursassessment.Rows(0)("NAC_MEDICATIONHIST"))) & " </td></tr>")
                End If
                If Not IsDBNull(dtnursassessment.Rows(0)("NAC_PASTHIST")) Then
                    sbHtml.AppendLine("<tr><td class='PrintSubTitle' style='margin-left:0px;'>PAST HISTORY</td></tr>")
                    sbHtml.AppendLine("<tr><td>" & HttpUtility.HtmlEncode(CStr(dtnursassessment.Rows(0)("NAC_PASTHIST"))) & " </td></tr>")
                End If
                If Not IsDBNull(dtnursassessment.Rows(0)("NAC_FAMILYHIST")) Then
                    sbHtml.AppendLine("<tr><td class='PrintSubTitle' style='margin-left:0px;'>FAMILY HISTORY</td></tr>")
                    sbHtml.AppendLine("<tr><td>" & HttpUtility.HtmlEncode(CStr(dtnursassessment.Rows(0)("NAC_FAMILYHIST"))) & " </td></tr>")
                End If
                If Not IsDBNull(dtnursassessment.Rows(0)("NAC_ALLERGY")) Then
                    sbHtml.AppendLine("<tr><td class='PrintSubTitle' style='margin-left:0px;'>ALLERGY</td></tr>")
                    sbHtml.AppendLine("<tr><td>" & HttpUtility.HtmlEncode(CStr(dtnursassessment.Rows(0)("NAC_ALLERGY"))) & " </td></tr>")
                End If
                sbHtml.AppendLine("</table></div></div>")

            End If
            ' Vitals panels are collected separately and appended after the assessment block, so
            ' they always follow it in the output.
            Dim _StrVitalsInfoForVitalHistoryPanel As New StringBuilder
            Dim sVitInfoOneByOne As String = ""

            Dim _objOpConsultBLL As New OpConsultBLL

            ' If _dtvital is Nothing, reading Rows throws here and the catch below returns
            ' Nothing.
            For i As Integer = 0 To _dtvital.Rows.Count - 1

                ' The fragment for one vitals row is placed later inside a table element, so it is
                ' expected to be table-row markup; it is inserted unencoded.
                Dim sVitInfoOneByOne1 As String = _objOpConsultBLL.EMRVitalswithPanicDataColorIndication(_dtvital.Rows(i), "")

                ' The accumulator is cleared whenever it is written out, so each panel carries
                ' exactly one row's fragment. A row whose trimmed fragment is empty adds no panel.
                sVitInfoOneByOne = sVitInfoOneByOne + sVitInfoOneByOne1.Trim()
                If (sVitInfoOneByOne <> String.Empty) Then
                    Dim spant As String = ""
                    ' The triage badge is added only when NAC_TRIAGEVITAL is non-null and equal to
                    ' Y. Any other value leaves spant empty and the second header cell blank.
                    If Not IsDBNull(_dtvital.Rows(i)("NAC_TRIAGEVITAL")) Then
                        If _dtvital.Rows(i)("NAC_TRIAGEVITAL").ToString() = "Y" Then
                            spant = "<span id='showTriage'  class='Legend LGShadow Priority' title='Triage Vitals' style='float: left;background-color: #ea2a0b;color: white;width: 10px;height: 12px;font-size: 13px;font-weight: bold;padding-right: 4px;'>T</span>"
                        End If
                    End If
                    ' Each panel is a fixed-width bordered block holding a title row with the
                    ' optional badge and a nested table for that row's vitals.
                    _StrVitalsInfoForVitalHistoryPanel.AppendLine("<div class='W40 FLM10  LGBorder LGShadow'>")
                    _StrVitalsInfoForVitalHistoryPanel.AppendLine("<table style='width:100%;border:none;' cellspacing='0' cellpadding='0'>")
                    _StrVitalsInfoForVitalHistoryPanel.AppendLine("<tr style='height: 26px;'><td  class='PrintSubTitle' style='margin-left:0px;'>Vitals Information </td><td>" + spant + "</td></tr>")
                    _StrVitalsInfoForVitalHistoryPanel.AppendLine("<tr><td colspan='2'><table style='border:1px solid #999494;' cellspacing='0' cellpadding='0' >" + sVitInfoOneByOne + "</table></td></tr>")
                    _StrVitalsInfoForVitalHistoryPanel.AppendLine("</table>")
                    _StrVitalsInfoForVitalHistoryPanel.AppendLine("</div>")
                    sVitInfoOneByOne = String.Empty
                End If
            Next

            ' When no row produced content, nothing is appended and the result holds only the
            ' assessment block, or nothing at all.
            If _StrVitalsInfoForVitalHistoryPanel.Length > 0 Then
                sbHtml.AppendLine(_StrVitalsInfoForVitalHistoryPanel.ToString())
            End If


            Return sbHtml
        Catch ex As Exception
            ' The exception is not rethrown and its details are not saved; only the fixed message
            ' is logged before execution reaches Return Nothing.
            Dim objLogging As New AppSettings
            objLogging.SaveTextToFile("AjaxReques: Failed to Load Nurse Assessment Clob Data")
        End Try
        Return Nothing
    End Function

End Class
