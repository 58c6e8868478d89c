' Builds an HTML panel that shows saved entries of a dynamic clinical form as running sentences
' instead of field-by-field tables. For each save point, it fetches the saved field values through
' GetSavedPageData and walks the page design rows in order, turning each filled control into a
' "Label:value." fragment. Fragments and section headings are collected on a stack so that
' headings left without any values can be removed. The stack is then flattened into one table
' cell, followed by a narration line naming the document and the user who entered it. The History
' caption, minimize icon and starting visibility depend on CallFrom and the label head.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web
Imports System.Web.UI.HtmlControls


Partial Public Class EMRIPDynamicPageDisplayBLL

    ''' <summary>
    ''' Returns the outer div as an HtmlGenericControl, or Nothing if any step throws. IpNo is read
    ''' as an admission number when OPIP is "IP" and as a visit number otherwise.
    ''' _dtListOfDataSavePoints needs the columns DOC_NAME, UserName, IcdEntDate, opnKey, IcnSlno
    ''' and EDN_TYPE. _dtPageDesignForType needs EDC_CONTROLTYPE, LEVEL, EDN_SLNO and Labeled, and
    ''' its row order sets the order of the sentence.
    ''' </summary>
    Public Function CreateDashBoardForDisplayInSentence(ByVal IpNo As String, ByVal _DivLabelHead As String, ByVal _dtPageDesignForType As DataTable, ByVal _dtListOfDataSavePoints As DataTable, Optional ByVal SingleEntry As Boolean = False, Optional ByRef CallFrom As String = "", Optional ByVal OPIP As String = "IP", Optional ByVal EnableTextSelect As Boolean = False)
        Try


            ' When some design rows have a null EDN_TEMPLATESLNO, only those rows are kept. If
            ' none do, the whole design table is used unchanged, because CopyToDataTable is
            ' reached only when the filter matches at least one row.
            If _dtPageDesignForType.Select("EDN_TEMPLATESLNO is null", "").Count > 0 Then _dtPageDesignForType = _dtPageDesignForType.Select("EDN_TEMPLATESLNO is null", "").CopyToDataTable()
            Dim DudashBoard As String
            Dim DocName As String
            Dim UserName As String
            Dim _Divmaster As New HtmlGenericControl("div")

            ' History mode applies only when CallFrom is empty and the head is exactly "History".
            ' In that mode the result is wrapped in _Divmaster, which gets a clickable "History"
            ' caption in an h4 and a clearing div, and has its border and shadow removed.
            If (String.IsNullOrEmpty(CallFrom) AndAlso _DivLabelHead = "History") Then
                Dim _Divotherborder As New HtmlGenericControl("div")
                _Divotherborder.InnerHtml = _DivLabelHead
                _Divotherborder.Attributes.Add("class", "DivEvHistory DivShowHistory")
                _Divotherborder.Attributes.Add("style", "margin-left:100px;margin-top:-47px;")
                _Divotherborder.Attributes.Add("title", "Click here to view history")

                Dim header As New HtmlGenericControl("h4")
                header.Attributes.Add("style", "background-color:white")
                header.Controls.Add(_Divotherborder)
                _Divmaster.Controls.Add(header)
                Dim cleardiv As New HtmlGenericControl("div")
                cleardiv.Attributes.Add("class", "Clear")
                _Divmaster.Controls.Add(cleardiv)
                _Divmaster.Attributes.Add("style", "border:none;box-shadow:none;")
            End If

            ' This div is the panel returned in every mode except History. In History mode it is
            ' nested inside _Divmaster at the end.
            Dim _divTsdashboard As New HtmlGenericControl("div")
            _divTsdashboard.Attributes.Add("class", "TSDashBoard LGBorder LGShadow W60 W98")
            ' Outside History mode, a titled header with a minimize icon is added, except when the
            ' head is "Subjective", which gets no header at all. For CallFrom "PR" the icon is
            ' rendered but hidden.
            If Not (String.IsNullOrEmpty(CallFrom) AndAlso _DivLabelHead = "History") Then
                If Not (_DivLabelHead = "Subjective") Then
                    Dim _header As New HtmlGenericControl("h4")
                    If CallFrom = "PR" Then
                        _header.InnerHtml = _DivLabelHead + " " + "<img src='../img/minimize16.png' border='0'  data-value=""0"" class='DocMaximize FLR' title='Minimize View' style='display:none' />"
                    Else
                        _header.InnerHtml = _DivLabelHead + " " + "<img src='../img/minimize16.png' border='0' data-value=""0"" class='DocMaximize FLR' title='Minimize View' />"
                    End If


                    _divTsdashboard.Controls.Add(_header)
                End If
            End If

            ' The content div starts hidden (display:none) in History mode and visible otherwise.
            ' EnableTextSelect only adds the selectdashBoard class.
            Dim _divDashContent As New HtmlGenericControl("div")
            If (String.IsNullOrEmpty(CallFrom) AndAlso _DivLabelHead = "History") Then
                If EnableTextSelect = True Then
                    _divDashContent.Attributes.Add("class", "DashContent divHistory selectdashBoard")
                Else
                    _divDashContent.Attributes.Add("class", "DashContent divHistory")
                End If
                _divDashContent.Attributes.Add("style", "display:none")
            Else
                If EnableTextSelect = True Then
                    _divDashContent.Attributes.Add("class", "DashContent selectdashBoard")
                Else
                    _divDashContent.Attributes.Add("class", "DashContent")
                End If

            End If

            ' These initial objects are replaced for each save point inside the loop, so none of
            ' them is rendered as created here.
            Dim tableout As New HtmlTable
            Dim RowOut As New HtmlTableRow
            Dim cellOut As New HtmlTableCell

            tableout.Attributes.Add("class", "TableData FS11 TableDataHover")
            tableout.Style.Add("width", "100%")
            Dim subrowinTable As New HtmlTableRow


            ' Each save point produces its own table and narration block, appended to
            ' _divDashContent in the order the save points appear.
            For Each dr As DataRow In _dtListOfDataSavePoints.Rows
                ' Null document and user names become empty strings so the narration at the end
                ' can still be built.
                If Not IsDBNull(dr("DOC_NAME")) Then
                    DocName = CStr(dr("DOC_NAME"))
                Else
                    DocName = ""
                End If

                If Not IsDBNull(dr("UserName")) Then
                    UserName = CStr(dr("UserName"))
                Else
                    UserName = ""
                End If
                ' A time label is shown above each entry only when there is more than one save
                ' point. It takes the second and third space-separated tokens of IcdEntDate as
                ' text, so a value with fewer than three tokens raises an index error and the
                ' whole method returns Nothing.
                If _dtListOfDataSavePoints.Rows.Count > 1 Then
                    Dim caldate As Date = Date.Now
                    Dim time As String = caldate.ToString("T")
                    Dim _divrowdateCont As New HtmlGenericControl("div")
                    _divrowdateCont.Attributes.Add("class", "SubText")
                    _divrowdateCont.InnerText = dr("IcdEntDate").ToString().Split(" ")(1) + " " + dr("IcdEntDate").ToString().Split(" ")(2)
                    _divDashContent.Controls.Add(_divrowdateCont)
                End If
                ' A fresh table per save point keeps each entry's rows separate from the others.
                tableout = New HtmlTable()
                tableout.Attributes.Add("class", "TableData FS11 TableDataHover")
                tableout.Style.Add("width", "100%")

                ' The request DTO carries either the IP number or the visit number, according to
                ' OPIP, plus the keys of this save point. GetSavedPageData is expected to return
                ' rows with EDN_SLNO and ICC_DATA columns.
                Dim _ipdynamicPage As New EMRIPDynamicPageDisplayDto()
                If (OPIP = "IP") Then
                    _ipdynamicPage.IpNo = IpNo
                    _ipdynamicPage.OPIP = "IP"
                Else
                    _ipdynamicPage.VisitNo = IpNo
                    _ipdynamicPage.OPIP = "OP"
                End If
                _ipdynamicPage.OpnKey = dr("opnKey").ToString()
                _ipdynamicPage.IcnSlno = dr("IcnSlno").ToString()
                _ipdynamicPage.EdnType = dr("EDN_TYPE").ToString()

                Dim dtIpdynamicDataRow As New DataTable
                ' A separate instance of this class is created to fetch the saved values rather
                ' than calling through Me.
                Dim ipDynaBll As New EMRIPDynamicPageDisplayBLL()
                dtIpdynamicDataRow = ipDynaBll.GetSavedPageData(_ipdynamicPage, False)
                ' A save point with no saved rows produces no table and no narration line.
                If dtIpdynamicDataRow.Rows.Count > 0 Then
                    RowOut = New HtmlTableRow()
                    cellOut = New HtmlTableCell()
                    Dim HeadLevel As Integer = 1
                    Dim IsHead As Boolean = False
                    Dim IsCheckedTheValue As Boolean = False
                    Dim temLevel As Integer = 0
                    Dim divContents As String = ""
                    ' Collects sentence fragments in document order. Indexing a Stack enumerates
                    ' from the top, so stkTextData(0) is always the most recently pushed fragment.
                    ' Only heading fragments ("Patient is known" or "Patient for") are ever
                    ' popped, and only when they sit on top, meaning no value was pushed after
                    ' them.
                    Dim stkTextData As New System.Collections.Generic.Stack(Of String)
                    For Each drpg As DataRow In _dtPageDesignForType.Rows

                        Dim divContent As String = ""
                        Dim divContent1 As String = ""
                        Dim drvValue As DataRow
                        ' Design rows without a control type are skipped entirely, including the
                        ' level tracking.
                        If Not IsDBNull(drpg("EDC_CONTROLTYPE")) Then
                            ' A drop in LEVEL marks the end of a nested group. If a heading is
                            ' still on top, it had no values under it and is removed. For example,
                            ' with levels 2, 3, 1, the row at level 1 sees temLevel 3, resets it
                            ' to 0 and pops a bare heading; a following level-1 row sets temLevel
                            ' back to 1. A null LEVEL makes Convert.ToInt16 throw, which ends in
                            ' the Catch.
                            If temLevel > Convert.ToInt16(drpg("LEVEL")) Then
                                temLevel = 0
                                If stkTextData.Count > 0 AndAlso (stkTextData(0).ToString().Contains("Patient is known") Or stkTextData(0).ToString().Contains("Patient for")) Then
                                    stkTextData.Pop()
                                End If
                                IsCheckedTheValue = False
                            Else
                                temLevel = Convert.ToInt16(drpg("LEVEL"))

                            End If
                            ' Each case looks up the saved row whose EDN_SLNO equals the design
                            ' row's EDN_SLNO and uses only the first match. Control types not
                            ' listed here add nothing. Values from ICC_DATA are HTML-encoded
                            ' before being pushed, while labels and heading markup are pushed as
                            ' raw HTML.
                            Select Case drpg("EDC_CONTROLTYPE")

                                Case "TEXTAREA"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not IsDBNull(drvValue("ICC_DATA")) Then
                                            ' divContents accumulates a plain-text copy of the
                                            ' fragments; only stkTextData feeds the rendered cell.
                                            divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA") & ". "
                                            stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString()) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                ' Starts a "Patient is known" heading shown in red. If the heading
                                ' before it collected no value (IsCheckedTheValue False) and is
                                ' still on top, it is popped first, so consecutive empty headings
                                ' do not pile up. IsCheckedTheValue is cleared so the new heading
                                ' counts as empty until a value follows.
                                Case "JUMPCHECKBOX"
                                    divContents = divContents & drpg("Labeled") & " "
                                    If Not IsCheckedTheValue Then
                                        If stkTextData.Count > 0 Then
                                            If stkTextData(0).ToString().Contains("Patient is known") Then
                                                stkTextData.Pop()
                                            End If
                                        End If
                                    End If

                                    stkTextData.Push("Patient is known <span style='color:red'>" & drpg("Labeled") & "</span>, ")
                                    IsCheckedTheValue = False
                                ' "<T>" is read as Yes and any other stored value as No. Both
                                ' outcomes count as a recorded value, so a No still keeps the
                                ' preceding heading.
                                Case "BUTTONCHECKBOX"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If drvValue("ICC_DATA").ToString() = "<T>" Then
                                            divContents = divContents & drpg("Labeled") & ":Yes. "
                                            stkTextData.Push(drpg("Labeled") & ":Yes. ")
                                        Else
                                            stkTextData.Push(drpg("Labeled") & ":No. ")
                                        End If
                                        IsCheckedTheValue = True
                                    End If
                                ' Same Yes/No rule as BUTTONCHECKBOX. Here the No text also goes
                                ' into divContents.
                                Case "NORMALCHECKBOX"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If drvValue("ICC_DATA").ToString() = "<T>" Then
                                            divContents = divContents & drpg("Labeled") & ":Yes. "
                                            stkTextData.Push(drpg("Labeled") & ":Yes. ")
                                        Else
                                            divContents = divContents & drpg("Labeled") & ":No. "
                                            stkTextData.Push(drpg("Labeled") & ":No. ")

                                        End If
                                        IsCheckedTheValue = True
                                    End If
                                ' Underscores in the stored value are shown as spaces. A null
                                ' ICC_DATA becomes an empty string through ToString and is
                                ' skipped.
                                Case "DROPDOWN"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ")) Then
                                            divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA").ToString().Replace("_", " ") & ". "
                                            stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace("_", " ")) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                ' Expects ICC_DATA as two parts separated by "|" and prints the
                                ' second part before the first. For example, "a|b" gives "Label:b,
                                ' a. ". The first part is printed without the underscore
                                ' replacement. The fragment is skipped only when both parts are
                                ' empty, and a value with no "|" raises an index error that ends
                                ' in the Catch.
                                Case "DROPDOWNFREETEXT"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ")) Then
                                            If Not (String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(0)) And String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(1))) Then
                                                divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(1) & ", " & drvValue("ICC_DATA").ToString().Split("|")(0) & ". "
                                                stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(1)) & ", " & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Split("|")(0)) & ". ")

                                                IsCheckedTheValue = True
                                            End If
                                        End If
                                    End If
                                ' Same two-part rule as DROPDOWNFREETEXT, but the parts are
                                ' printed in stored order with underscores replaced in both. For
                                ' example, "a|b" gives "Label:a, b. ".
                                Case "TEXTDROPDOWN"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ")) Then
                                            If Not (String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(0)) And String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(1))) Then
                                                divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(0) & ", " & drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(1) & ". "
                                                stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(0)) & ", " & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace("_", " ").Split("|")(1)) & ". ")

                                                IsCheckedTheValue = True
                                            End If
                                        End If
                                    End If
                                ' Null values are skipped. Any other value, including an empty
                                ' string, is printed as stored.
                                Case "DATETEXTBOX"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not IsDBNull(drvValue("ICC_DATA")) Then
                                            divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA") & ". "
                                            stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString()) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                Case "NUMBERTEXTBOX"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not IsDBNull(drvValue("ICC_DATA")) Then
                                            divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA") & ". "
                                            stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString()) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If

                                Case "TEXTBOX"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not IsDBNull(drvValue("ICC_DATA")) Then
                                            divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA") & ". "
                                            stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString()) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                ' Only "<T>" adds a "True" fragment. Any saved row, even with
                                ' another value, still marks the heading as having content.
                                Case "OPTION"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If drvValue("ICC_DATA").ToString() = "<T>" Then
                                            divContents = divContents & drpg("Labeled") & ":" & "True. "
                                            stkTextData.Push(drpg("Labeled") & ":" & "True. ")
                                        End If
                                        IsCheckedTheValue = True
                                    End If
                                ' With a "|", the part before it is a check flag and the part
                                ' after it is text. "Y|x" gives "Label:Yes, x. ", "N|x" gives
                                ' "Labelx. " with the label running straight into the text, "Y|"
                                ' gives "Label:Yes. ", and "N|" pushes nothing but still sets
                                ' IsCheckedTheValue. Without a "|", the whole value is treated as
                                ' checked text, so "x" gives "Label:Yes, x. ".
                                Case "CHECKTEXTBOX"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not IsDBNull(drvValue("ICC_DATA")) Then
                                            If drvValue("ICC_DATA").ToString().IndexOf("|") > -1 Then
                                                Dim chxCheck As String = drvValue("ICC_DATA").ToString().Split("|")(0)
                                                Dim txtContent As String = drvValue("ICC_DATA").ToString().Split("|")(1)

                                                If Not String.IsNullOrEmpty(txtContent) Then
                                                    divContents = divContents & drpg("Labeled") & IIf(chxCheck = "Y", ":Yes,", "") & txtContent & ". "
                                                    stkTextData.Push(drpg("Labeled") & IIf(chxCheck = "Y", ":Yes, ", "") & HttpUtility.HtmlEncode(txtContent) & ". ")
                                                ElseIf chxCheck = "Y" Then
                                                    divContents = divContents & drpg("Labeled") & ":Yes. "
                                                    stkTextData.Push(drpg("Labeled") & ":Yes. ")
                                                End If
                                            Else
                                                divContents = divContents & drpg("Labeled") & ":Yes, " & drvValue("ICC_DATA") & ". "
                                                stkTextData.Push(drpg("Labeled") & ":Yes, " & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString()) & ". ")
                                            End If
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                ' Applies the same flag-and-text rules as CHECKTEXTBOX.
                                Case "CHECKTEXTBOXSMALL"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not IsDBNull(drvValue("ICC_DATA")) Then
                                            If drvValue("ICC_DATA").ToString().IndexOf("|") > -1 Then
                                                Dim chxCheck As String = drvValue("ICC_DATA").ToString().Split("|")(0)
                                                Dim txtContent As String = drvValue("ICC_DATA").ToString().Split("|")(1)

                                                If Not String.IsNullOrEmpty(txtContent) Then
                                                    divContents = divContents & drpg("Labeled") & IIf(chxCheck = "Y", ":Yes,", "") & txtContent & ". "
                                                    stkTextData.Push(drpg("Labeled") & IIf(chxCheck = "Y", ":Yes, ", "") & HttpUtility.HtmlEncode(txtContent) & ". ")
                                                ElseIf chxCheck = "Y" Then
                                                    divContents = divContents & drpg("Labeled") & ":Yes. "
                                                    stkTextData.Push(drpg("Labeled") & ":Yes. ")
                                                End If
                                            Else
                                                divContents = divContents & drpg("Labeled") & ":Yes, " & drvValue("ICC_DATA") & ". "
                                                stkTextData.Push(drpg("Labeled") & ":Yes, " & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString()) & ". ")
                                            End If
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                ' Starts a "Patient for" section heading in red, preceded by two
                                ' line breaks. An empty previous "Patient for" heading on top is
                                ' popped first. Only that heading text is checked here, not
                                ' "Patient is known".
                                Case "NEWDIV"
                                    divContents = divContents & drpg("Labeled") & " "
                                    If Not IsCheckedTheValue Then
                                        If stkTextData.Count > 0 Then
                                            If stkTextData(0).ToString().Contains("Patient for") Then
                                                stkTextData.Pop()
                                            End If
                                        End If
                                    End If
                                    stkTextData.Push("<br /> <br />" & " Patient for <span style='color:red'>" & drpg("Labeled") & "</span><br />")
                                    IsCheckedTheValue = False
                                Case "TEXTAREASMALL"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not IsDBNull(drvValue("ICC_DATA")) Then
                                            divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA") & ". "
                                            stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString()) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                Case "DROPDOWNLISTS"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ")) Then
                                            divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA").ToString().Replace("_", " ") & ". "
                                            stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace("_", " ")) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If

                                ' The stored text is shown on its own, without the design label.
                                Case "NEWLABEL"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ")) Then
                                            divContents = divContents & drvValue("ICC_DATA").ToString().Replace("_", " ") & ". "
                                            stkTextData.Push(HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace("_", " ")) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                Case "FULLABEL"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("_", " ")) Then
                                            divContents = divContents & drvValue("ICC_DATA").ToString().Replace("_", " ") & ". "
                                            stkTextData.Push(HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace("_", " ")) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If
                                ' A value that is exactly ">" is treated as empty. Otherwise each
                                ' ">" becomes a comma and no closing ". " is added, so "a>b" gives
                                ' "Label:a,b".
                                Case "DBLTEXTAREA"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault()
                                    If Not IsNothing(drvValue) Then
                                        If Not String.IsNullOrEmpty(drvValue("ICC_DATA").ToString()) Then
                                            If drvValue("ICC_DATA") <> ">" Then
                                                divContents = divContents & drvValue("ICC_DATA").ToString().Replace(">", ",") & ""
                                                stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace(">", ",")))
                                                IsCheckedTheValue = True
                                            End If
                                        End If

                                    End If
                                ' Stored items separated by "|" are joined with commas, so "x|y"
                                ' gives "Label:x,y. ". A value made only of "|" characters counts
                                ' as empty and is skipped.
                                Case "CHECKBOXLIST"
                                    drvValue = dtIpdynamicDataRow.Select("EDN_SLNO=" & drpg("EDN_SLNO")).FirstOrDefault
                                    If Not IsNothing(drvValue) Then
                                        If Not String.IsNullOrEmpty(drvValue("ICC_DATA").ToString().Replace("|", "")) Then
                                            divContents = divContents & drpg("Labeled") & ":" & drvValue("ICC_DATA").ToString().Replace("|", ",") & ". "
                                            stkTextData.Push(drpg("Labeled") & ":" & HttpUtility.HtmlEncode(drvValue("ICC_DATA").ToString().Replace("|", ",")) & ". ")
                                            IsCheckedTheValue = True
                                        End If
                                    End If

                            End Select

                        End If
                    Next


                    ' After the last design row, a heading left on top has nothing under it and is
                    ' removed. Only one such heading is removed here.
                    If stkTextData.Count > 0 AndAlso (stkTextData(0).ToString().Contains("Patient is known") Or stkTextData(0).ToString().Contains("Patient for")) Then
                        stkTextData.Pop()
                    End If

                    Dim divSentence As String = ""

                    ' Reading the stack from its bottom index up to index 0 restores push order,
                    ' so the sentence follows the design row order.
                    For sntk = stkTextData.Count - 1 To 0 Step -1
                        divSentence = divSentence & stkTextData(sntk)
                    Next
                    ' InnerHtml is used so the heading spans and line breaks render as markup.
                    ' User values are already encoded at push time.
                    cellOut.InnerHtml = divSentence


                    cellOut.Style.Add("word-break", "break-word")
                    RowOut.Controls.Add(cellOut)

                    ' colspan 3 lets the single sentence cell span a three-column table layout.
                    cellOut.Attributes.Add("colspan", "3")

                    RowOut.Attributes.Add("class", "DataSetRow")
                    tableout.Controls.Add(RowOut)
                    IsCheckedTheValue = False
                    'Add the DummyRow
                    Dim RowDummy As New HtmlTableRow
                    ' The dummy row marks the end of the table for the pass below, which always
                    ' hides it.
                    RowDummy.Attributes.Add("class", "dummyRow")
                    tableout.Controls.Add(RowDummy)
                    ' A HeadRow or SubRow is hidden when another header or the dummy row is
                    ' reached before any DataSetRow, because such a header has no data under it. A
                    ' DataSetRow clears both pending flags. This table only ever holds one
                    ' DataSetRow and the dummy row, so in practice the pass only hides the dummy
                    ' row.
                    Dim calHead As Boolean = False
                    Dim indexHeader As Integer = 0
                    Dim calSubHead As Boolean = False
                    Dim indexSubHeader As Integer = 0
                    For hid = 0 To tableout.Rows.Count - 1
                        Dim varAttribute As String = tableout.Rows(hid).Attributes("class")
                        If tableout.Rows(hid).Attributes("class") = "HeadRow" Then
                            If calHead = True Then
                                tableout.Rows(indexHeader).Visible = False
                            End If
                            calHead = True
                            indexHeader = hid

                            If calSubHead = True Then
                                tableout.Rows(indexSubHeader).Visible = False
                                calSubHead = False
                            End If
                        End If

                        If tableout.Rows(hid).Attributes("class") = "SubRow" Then
                            If calSubHead = True Then
                                tableout.Rows(indexSubHeader).Visible = False
                            End If
                            calSubHead = True
                            indexSubHeader = hid
                        End If

                        If tableout.Rows(hid).Attributes("class") = "DataSetRow" Then
                            calHead = False
                            calSubHead = False
                        End If

                        If tableout.Rows(hid).Attributes("class") = "dummyRow" Then
                            If calSubHead = True Then
                                tableout.Rows(indexSubHeader).Visible = False
                            End If

                            If calHead = True Then
                                tableout.Rows(indexHeader).Visible = False

                            End If
                            tableout.Rows(hid).Visible = False
                        End If
                    Next

                    _divDashContent.Controls.Add(tableout)


                    ' The narration is floated right and shows the document name and the user who
                    ' entered the data, both HTML-encoded.
                    Dim _divarender As New HtmlGenericControl("div")
                    _divarender.Attributes.Add("class", "DashBoardNarration")

                    _divarender.InnerHtml = "<div style='float:right;color:black'>For. " & HttpUtility.HtmlEncode(DocName) & "<br />  Entered by : " & HttpUtility.HtmlEncode(UserName) & "</div>"
                    _divDashContent.Controls.Add(_divarender)


                End If


            Next
            ' The content div is attached only after every save point has been processed, so all
            ' entries sit inside one panel.
            _divTsdashboard.Controls.Add(_divDashContent)
            ' History mode returns the master wrapper with its caption; every other mode returns
            ' the dashboard div itself.
            If (String.IsNullOrEmpty(CallFrom) AndAlso _DivLabelHead = "History") Then
                _Divmaster.Controls.Add(_divTsdashboard)
                Return _Divmaster
            Else
                Return _divTsdashboard
            End If


        Catch ex As Exception
            ' Any exception is written to a text log with a fixed class label, this method's name
            ' (taken by reflection), the message and the source. The method then returns Nothing,
            ' so callers receive no partial panel.
            Dim _AppSettings As New AppSettings()
            _AppSettings.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", " & "Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        End Try

    End Function


End Class
