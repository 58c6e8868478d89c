' Builds HTML and script fragments for the outpatient consult record: emergency-room medication
' and infusion history tables, a period-type label, an image turned into a data URI, and a chart
' script block. The two table builders follow the same path. Each loads the rows for an ER visit
' key from PrescriptionBLL and writes one header row. It then writes one row per record, looking
' up staff names through UserProfileBLL. The image helpers run in sequence: a download from a URL
' feeds the Base64 encoder. No state is shared between methods.
Imports System.Net
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.EMRItemDto
Imports Cylaza.Sysatro.CAS.Core.UnitDto
Imports Cylaza.Sysatro.CAS.Core.UserProfileDto
Imports Cylaza.Sysatro.CAS.RecordRight
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.Security
Imports Cylaza.Sysatro.CAS.Core.SysatroException
Imports System.Web

Partial Public Class OpConsultBLL

    ''' <summary>
    ''' Downloads the file at the given URL and returns it as a data URI usable in an img src. The
    ''' prefix always declares PNG, whatever the downloaded bytes are. If the download fails, the
    ''' exception is logged and the variable is never assigned, so the function returns Nothing.
    ''' </summary>
    Private Function GetImageDataAsBase64(ByVal sFile As String) As String
        Dim sBase64ImgData As String
        Try
            sBase64ImgData = "data:image/png;base64, " +
                         Convert.ToBase64String(GetImageFromUrl(sFile))
        Catch ex As Exception
            ' The log line records the method name, the exception message and the raw URL of the
            ' current web request, so HttpContext.Current must be available when this runs.
            With New AppSettings
                .SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.Name &
                               " , Exception: " & ex.Message &
                               " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            End With
        End Try
        Return sBase64ImgData
    End Function

    ''' <summary>
    ''' Returns the raw response body as bytes. The Using block disposes the WebClient even when
    ''' DownloadData throws, and the exception then reaches the caller.
    ''' </summary>
    Private Function GetImageFromUrl(ByVal Url As String) As Byte()
        Using webClient As New WebClient()
            Return webClient.DownloadData(Url)
        End Using
    End Function

#Region "PeriodType"
    ''' <summary>
    ''' Maps a period enum value to its English plural label. Any value not listed, for example an
    ''' unhandled enum member, falls through and returns an empty string.
    ''' </summary>
    Public Function GetPeriodType(ByVal nCode As EMRItemDto.PeriodTypes) As String
        Dim sPeriodType As String = ""
        Select Case nCode
            Case EMRItemDto.PeriodTypes.Days
                sPeriodType = "Days"
            Case EMRItemDto.PeriodTypes.Weeks
                sPeriodType = "Weeks"
            Case EMRItemDto.PeriodTypes.Hours
                sPeriodType = "Hours"
            Case EMRItemDto.PeriodTypes.Months
                sPeriodType = "Months"
            Case EMRItemDto.PeriodTypes.Years
                sPeriodType = "Years"
        End Select
        Return sPeriodType
    End Function
#End Region
#Region "ER Doctor Discharge Medication"
    ''' <summary>
    ''' Returns an HTML table of ER medications for the visit, or an empty string when the key is
    ''' zero or negative or no rows are found, so callers can test for empty. The ByRef arguments
    ''' also report the latest edit time and the user name of the first row.
    ''' </summary>
    Public Function GetERMedicationsTable(ByVal nOpnKey As Long, Optional ByRef _EntryDate As Date = Nothing,
                           Optional ByRef UserName As String = "") As String
        Dim oER As New PrescriptionBLL
        Dim sHtml As String = ""
        Dim General As New ClassDbFunctions
        If nOpnKey > 0 Then
            Dim tblER As New DataTable
            tblER = oER.LoadERMedications(nOpnKey)
            If tblER.Rows.Count > 0 Then
                ' Compute returns DBNull when every EditTime is null, so _EntryDate is left
                ' unchanged in that case. Otherwise it receives the newest EditTime across all
                ' rows.
                Dim oMaxEditTime As Object = tblER.Compute("MAX(EditTime)", "")
                If Not IsDBNull(oMaxEditTime) Then _EntryDate = oMaxEditTime
                ' UserName comes from the first row only, whatever the other rows hold.
                If Not IsDBNull(tblER.Rows(0)("USERNAME")) Then UserName = tblER.Rows(0)("USERNAME").ToString()
                ' The ten header cells below fix the column order. Every data row must append
                ' exactly ten cells in the same order, or the columns shift.
                sHtml = "<table width='100%' class='TableData FS11 TableDataHover' align='center' cellpadding='0' cellspacing='1'>"
                sHtml += " <tr>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Order Time </th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Medication</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Schedule Time </th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Dose</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Unit</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Route</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Ordered by</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Checked by/ ID #</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Given by RN/ ID#</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Time given</th>"
                sHtml += "</tr>"
                Dim oRow As DataRow
                For Each oRow In tblER.Rows
                    sHtml += "<tr>"
                    ' Each column follows one pattern: a database null gives a non-breaking-space
                    ' cell, so the row still has its full cell count. A non-null value gives a
                    ' left-aligned cell.
                    If Not IsDBNull(oRow("EditTime")) Then
                        ' The custom format with the invariant culture keeps '/' and ':' as
                        ' literal separators. A culture with other date separators would otherwise
                        ' change them.
                        sHtml += "<td style='text-align: left;'>" & CDate(oRow("EditTime")).ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("FullMedicineName")) Then
                        ' vbProperCase capitalises the first letter of each word and lowercases
                        ' the rest, so "paracetamol 500MG tab" shows as "Paracetamol 500mg Tab".
                        ' The text is HTML-encoded after casing.
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(StrConv(oRow("FullMedicineName").ToString(), vbProperCase)) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("OrderTime")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("OrderTime").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("Dosage")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("Dosage").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("UOM")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("UOM").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("Route")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("Route").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("OrderedDoc")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(StrConv(oRow("OrderedDoc").ToString(), vbProperCase)) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If

                    ' A new profile lookup object is made per row. Each non-null CheckedBy or
                    ' GivenBy code costs one GetDatatable query.
                    Dim oUser As New UserProfileBLL
                    Dim oUserTable As New DataTable
                    If Not IsDBNull(oRow("CheckedBy")) Then
                        ' The user code is trimmed and each apostrophe is doubled, so a code such
                        ' as O'B becomes O''B and stays inside the quoted literal of the filter
                        ' expression.
                        oUserTable = oUser.GetDatatable("A.US_CODE = '" & oRow("CheckedBy").ToString().Trim().Replace("'", "''") & "'")
                        ' An unknown user code yields no rows and an empty cell, not the raw code.
                        If oUserTable.Rows.Count > 0 Then
                            sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oUserTable.Rows(0)("UserName").ToString) & "</td>"
                        Else
                            sHtml += "<td>&nbsp;</td>"
                        End If

                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If

                    If Not IsDBNull(oRow("GivenBy")) Then
                        oUserTable = oUser.GetDatatable("A.US_CODE = '" & oRow("GivenBy").ToString().Trim().Replace("'", "''") & "'")
                        If oUserTable.Rows.Count > 0 Then
                            sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oUserTable.Rows(0)("UserName").ToString) & "</td>"
                        Else
                            sHtml += "<td>&nbsp;</td>"
                        End If
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("GivenTime")) Then
                        ' CStr converts the GivenTime value with the current culture's default
                        ' formatting, unlike the invariant format used for EditTime.
                        sHtml = sHtml & "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(CStr(oRow("GivenTime"))) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    sHtml += "</tr>"
                Next
                sHtml += "</table>"
            End If
        End If
        Return sHtml
    End Function
#End Region
#Region "Er Infusion History"
    ''' <summary>
    ''' Returns an HTML infusion table for the visit, or an empty string when the key is not
    ''' positive or no rows come back. The optional ByRef arguments are not written by this method.
    ''' </summary>
    Public Function GetERInfusionTable(ByVal nOpnKey As Long, Optional ByRef _EntryDate As Date = Nothing,
                           Optional ByRef UserName As String = "") As String
        Dim oER As New PrescriptionBLL
        Dim sHtml As String = ""
        Dim General As New ClassDbFunctions
        If nOpnKey > 0 Then
            Dim tblER As New DataTable
            tblER = oER.LoadERInfusions(nOpnKey)
            If tblER.Rows.Count > 0 Then
                ' Ten headers here, matching the ten cells appended per row below. The last two
                ' columns show the GivenBy and CheckedBy user names, in that order.
                sHtml = "<table width='100%' class='TableData FS11 TableDataHover' align='center' cellpadding='0' cellspacing='1'>"
                sHtml += " <tr>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Order Time</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Fluid Type</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Schedule Time</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>INF. Time</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Additives</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Doctor</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Start Time</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>End Time</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Given by</th>"
                sHtml += "<th style='text-align: left;' class='TableHead'>Reviewed By</th>"
                sHtml += "</tr>"
                Dim oRow As DataRow
                For Each oRow In tblER.Rows
                    sHtml += "<tr>"
                    ' Null columns produce a non-breaking-space cell, which keeps every row at ten
                    ' cells.
                    If Not IsDBNull(oRow("EditTime")) Then
                        ' Uses the same invariant day/month/year 24-hour format as the medication
                        ' table, so both tables show order times alike.
                        sHtml += "<td style='text-align: left;'>" & CDate(oRow("EditTime")).ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("FluidName")) Then
                        ' Unlike the medication name, the fluid and doctor names are HTML-encoded
                        ' without proper-casing, so they appear exactly as stored.
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("FluidName").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("OrderTime")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("OrderTime").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("InfTime")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("InfTime").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("Additives")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("Additives").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("OrderedDRName")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("OrderedDRName").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("StartTime")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("StartTime").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    If Not IsDBNull(oRow("EndTime")) Then
                        sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oRow("EndTime").ToString) & "</td>"
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    Dim oUser As New UserProfileBLL
                    Dim oUserTable As New DataTable
                    If Not IsDBNull(oRow("GivenBy")) Then
                        ' Looks up the display name by user code. The trimmed code has each
                        ' apostrophe doubled before it is placed between single quotes in the
                        ' filter.
                        oUserTable = oUser.GetDatatable("A.US_CODE = '" & oRow("GivenBy").ToString().Trim().Replace("'", "''") & "'")
                        If oUserTable.Rows.Count > 0 Then
                            sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oUserTable.Rows(0)("UserName").ToString) & "</td>"
                        Else
                            sHtml += "<td>&nbsp;</td>"
                        End If
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    ' Reuses the same lookup object and table variable. The second query's result
                    ' replaces the first one's.
                    If Not IsDBNull(oRow("CheckedBy")) Then
                        oUserTable = oUser.GetDatatable("A.US_CODE = '" & oRow("CheckedBy").ToString().Trim().Replace("'", "''") & "'")
                        If oUserTable.Rows.Count > 0 Then
                            sHtml += "<td style='text-align: left;'>" & HttpUtility.HtmlEncode(oUserTable.Rows(0)("UserName").ToString) & "</td>"
                        Else
                            sHtml += "<td>&nbsp;</td>"
                        End If
                    Else
                        sHtml += "<td>&nbsp;</td>"
                    End If
                    sHtml += "</tr>"
                Next
                sHtml += "</table>"
            End If
        End If
        Return sHtml
    End Function
#End Region
#Region "Flash Chart"
    ''' <summary>
    ''' Returns a script block that renders a chart into the element with the given id. The chart
    ''' type, size and XML are spliced straight into the JavaScript text.
    ''' </summary>
    Private Function GetChart(ByVal sChartType As String, ByVal sWidth As String, ByVal sHeight As String, ByVal sDivId As String, ByVal sXml As String) As String
        Dim sHtml As String = ""
        sHtml = "<script type='text/javascript'>  "
        sHtml += "FusionCharts.setCurrentRenderer('javascript');"
        ' The chart always uses the fixed id ChartId_flash, so any chart already registered under
        ' that id is disposed first. Without this, rendering again on the same page would reuse an
        ' existing id.
        sHtml += "if (FusionCharts('ChartId_flash')) FusionCharts('ChartId_flash').dispose();"
        sHtml += "var chart = new FusionCharts('" & sChartType & "', 'ChartId_flash', '" & sWidth & "', '" & sHeight & "', '0', '1');"
        ' The XML sits inside a double-quoted JavaScript string. It must therefore contain no
        ' double quotes or line breaks, and its attributes need single quotes.
        sHtml += "chart.setXMLData( """ & sXml & """ );"
        ' The chart is drawn into the element whose id is sDivId. That element must exist in the
        ' page when this script runs.
        sHtml += "chart.render('" & sDivId & "');"
        sHtml += "</script>"
        Return sHtml
    End Function
#End Region

End Class
