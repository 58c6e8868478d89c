' Renders a saved dynamic form as read-only HTML for printing, or returns only a saved value when
' a description is passed. The control rows are either passed in or built by GenerateTreeForType.
' GetSavedPageData supplies the saved entry and PatientBLL supplies the patient rows. The rows are
' walked in order, and each control writes one block with its saved value shown as text. Container
' controls open divs that are closed on later rows from the GetDivClosing list, and style text
' from the rows is gathered into one style block at the end. Prior-form controls call the method
' again on a subset of another form's controls and nest that output in place.
Imports System.Text
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Linq
Imports Cylaza.Sysatro.CAS.DL
Imports Cylaza.Sysatro.Security
Partial Public Class EMRIPDynamicPageGenerationBLL

#Region "Public Methods"


    ''' <summary>
    ''' A non-empty _dtPriorControls is used directly as the control list instead of loading one.
    ''' GetLastEntry goes straight to GetSavedPageData. A non-empty Discription switches the method
    ''' to value-only mode. The result is the page HTML, or an empty string when anything inside
    ''' throws.
    ''' </summary>
    Public Function LoadHTMLForDynamicPagePrint(ByVal _EMRIPDynDto As EMRIPDynamicPageGenerationDto, Optional ByVal _dtPriorControls As DataTable = Nothing, Optional ByVal GetLastEntry As Boolean = True, Optional ByVal Discription As String = "") As String
        ' Declared outside the Try so that the Catch can still use it to log the failure.
        Dim genFunction As New AppSettings
        Try
            Dim stb As New StringBuilder
            Dim objectReturn As String
            ' A separate instance of this class loads the control list and the saved data here,
            ' while the prior-form branch further down calls GenerateTreeForType on the current
            ' instance.
            Dim EMRIPDynamicPageGenerationBLL As New EMRIPDynamicPageGenerationBLL
            Dim hosSettingDto As New HospitalSettingsDto
            Dim hosSettingBLL As New SettingsBLL
            ' The hospital settings supply WebImagePath for every image src and ShowUserLog for
            ' the footer that names the doctor and the entering user.
            hosSettingDto = hosSettingBLL.GetHospitalSettings()
            Dim patientBLL As New PatientBLL
            Dim dtPtData As New DataTable
            Dim dtDynTree As New DataTable
            Dim dtDynData As New DataTable
            Dim i As Integer
            ' Collects CSS rule text, one rule per line, from the page-start row and from each
            ' control's style. All of it is written out once, in a single style element, after the
            ' last row.
            Dim javascriptCode As String = ""
            Dim ShowUser As Boolean = True
            Dim User As String = ""
            Dim strDiscriptor As String = ""

            ' Outer wrapper for the whole page. It is closed only after all rows and the style
            ' block have been written, so the collected styles sit inside it.
            stb.AppendLine("<div style='width:100%;box-sizing:border-box;'>")
            'Get Dynamic Page Tree 
            If Not IsNothing(_dtPriorControls) Then
                ' A passed table with rows is rendered as is; this is how the prior-form branch
                ' feeds a filtered subset back into this method. An empty table falls back to the
                ' full list for EdnType with an empty second key.
                If _dtPriorControls.Rows.Count > 0 Then
                    dtDynTree = _dtPriorControls
                Else
                    dtDynTree = EMRIPDynamicPageGenerationBLL.GenerateTreeForType(_EMRIPDynDto.EdnType, "")
                End If
            Else
                ' Without a passed table, casualty pages build the list with a second key: EdnSlno
                ' for the Consultation action and IcnSlno for any other action. Every other module
                ' passes an empty key.
                If _EMRIPDynDto.CModule = "CASUALITY" And _EMRIPDynDto.FormAction = "Consultation" Then
                    dtDynTree = EMRIPDynamicPageGenerationBLL.GenerateTreeForType(_EMRIPDynDto.EdnType, _EMRIPDynDto.EdnSlno)
                ElseIf _EMRIPDynDto.CModule = "CASUALITY" And Not _EMRIPDynDto.FormAction = "Consultation" Then
                    dtDynTree = EMRIPDynamicPageGenerationBLL.GenerateTreeForType(_EMRIPDynDto.EdnType, _EMRIPDynDto.IcnSlno)
                Else
                    dtDynTree = EMRIPDynamicPageGenerationBLL.GenerateTreeForType(_EMRIPDynDto.EdnType, "")
                End If
            End If

            'Get Data For the page
            dtDynData = EMRIPDynamicPageGenerationBLL.GetSavedPageData(_EMRIPDynDto, GetLastEntry, "")

            ' Patient rows are only read by OBJECT controls. IP passes the IP number, and OP
            ' passes empty IP fields. Any other OPIP value leaves dtPtData as the empty table
            ' created above.
            If _EMRIPDynDto.OPIP = "IP" Then
                dtPtData = patientBLL.GetPatientById(_EMRIPDynDto.PtNo, "IP", _EMRIPDynDto.IpNo, _EMRIPDynDto.VisitSlNo, _EMRIPDynDto.DoctorCode)
            ElseIf _EMRIPDynDto.OPIP = "OP" Then
                dtPtData = patientBLL.GetPatientById(_EMRIPDynDto.PtNo, "", "", _EMRIPDynDto.VisitSlNo, _EMRIPDynDto.DoctorCode)
            End If
            ' Rows must be handled strictly in list order. Closing tags are decided from the
            ' previous row, and a container opens only when the next row names it as parent.
            ' Reordering the list changes the nesting of the printed page.
            If Not IsNothing(dtDynTree) Then
                For i = 0 To dtDynTree.Rows.Count - 1

                    ' Concatenating with "" turns a DBNull style into an empty string before the
                    ' split. The style text is a '|'-separated list of rule fragments; 'x|y'
                    ' splits into 'x' and 'y', and each is later prefixed with this control's id
                    ' selector.
                    Dim strControl As String = (dtDynTree.Rows(i)("EDC_CONTROLSTYLE") & "").ToString()
                    Dim arrStyle() As String = strControl.Split("|")
                    Dim strStyleInc As String = ""

                    Dim strParentDiv As String = ""
                    ' EDN_SLNO becomes the element id and the suffix of the divLabel and divfor_
                    ' ids. The collected CSS selectors are built from the same value, so both must
                    ' keep using this column.
                    Dim DivIDNo As String = dtDynTree.Rows(i)("EDN_SLNO").ToString()
                    ' A row with no control type, a description of 'PageStartFor_' plus the
                    ' trimmed form type, and non-null style text is the page-start row. Its style
                    ' text is page-level CSS and is taken without any selector prefix.
                    If IsDBNull(dtDynTree.Rows(i)("EDC_CONTROLTYPE")) AndAlso dtDynTree.Rows(i)("EDC_DESC").ToString() = "PageStartFor_" & dtDynTree.Rows(i)("EDN_TYPE").ToString.Trim AndAlso Not IsDBNull(dtDynTree.Rows(i)("EDC_CONTROLSTYLE")) Then
                        Dim javaScriptCodetext As String = dtDynTree.Rows(i)("EDC_CONTROLSTYLE").ToString()
                        If javaScriptCodetext.Trim.Length > 0 Then
                            ' Drops one trailing '|', checked after trimming. Remove uses the
                            ' TrimEnd length, so it hits that same character even when spaces
                            ' follow it; 'body{x}|  ' becomes 'body{x}  '.
                            If javaScriptCodetext.Trim().Substring(javaScriptCodetext.Trim().Length - 1, 1) = "|" Then
                                javaScriptCodetext = javaScriptCodetext.Remove(javaScriptCodetext.TrimEnd().Length - 1, 1)
                            End If
                        End If
                        javascriptCode = javascriptCode & javaScriptCodetext & vbNewLine
                    End If

                    ' Only rows with a control type produce markup, closings or per-control CSS.
                    ' The page-start row and other typeless rows contribute at most their
                    ' page-level CSS.
                    If Not IsDBNull(dtDynTree.Rows(i)("EDC_CONTROLTYPE")) Then
                        Dim control As String = dtDynTree.Rows(i)("EDC_DESC").ToString()
                        ' In the casualty module captions are blanked, so labels, jump-checkbox
                        ' headers and hidden caption divs print empty and only values show. NEWDIV
                        ' headers read EDC_DESC directly and still show it.
                        If _EMRIPDynDto.CModule = "CASUALITY" Then
                            control = ""
                        End If
                        ' Value-only mode returns from inside the loop at the first row that has a
                        ' control type, so no HTML is produced. If no row has a type, the full
                        ' HTML is returned instead. 'Fall_Risk' joins the saved values of keys
                        ' 10600 and 10607 with a comma, so '2' and '5' give '2,5'. Any other
                        ' description is used as a control key and its saved value is returned.
                        If Not Discription = "" And Discription = "Fall_Risk" Then
                            Dim value As String = GetSavedDataForControl(dtDynData, "10600").ToString()

                            value &= "," & GetSavedDataForControl(dtDynData, "10607").ToString()

                            Return value
                        ElseIf Not Discription = "" And Not Discription = "Fall_Risk" Then
                            Return GetSavedDataForControl(dtDynData, Discription).ToString()
                        End If

                        ' The GetDivClosing result is split on commas. In each entry the second
                        ' '|'-separated part is compared with the previous row's EDN_SLNO, and
                        ' every match writes one '</div>' before the current row's markup. Entries
                        ' without a '|' are ignored, and a row named in two entries closes two
                        ' levels.
                        Dim strDivCloseData As String = GetDivClosing(dtDynTree).ToString()
                        Dim arrDivClosing() As String = strDivCloseData.Split(",")
                        Dim strDivClosingCheck As String = ""

                        For Each strItem In arrDivClosing

                            Dim strText As String = strItem.ToString()
                            Dim arrText() As String = strText.Split("|")
                            If arrText.Length > 1 Then
                                strDivClosingCheck = arrText(1)
                                ' The first row has no previous row, so nothing can be closed
                                ' before it.
                                If i - 1 >= 0 Then
                                    If dtDynTree.Rows(i - 1)("EDN_SLNO").ToString().Trim() = strDivClosingCheck.ToString().Trim() Then
                                        stb.AppendLine("</div>")
                                    End If
                                End If
                            End If
                        Next

                        If Not IsDBNull(dtDynTree.Rows(i)("EDC_CONTROLTYPE")) Then

                            ' Unless noted, each case writes the same shape: a divLabel wrapper, a
                            ' LeftDiv holding the caption, and a RightDiv with the encoded saved
                            ' value inside a label whose id is EDN_SLNO. A type not listed here
                            ' writes no markup but still gets its CSS below.
                            Select Case dtDynTree.Rows(i)("EDC_CONTROLTYPE")
                                Case "TEXTAREA"
                                    ' Casualty text areas print only a non-blank value, with no
                                    ' caption column. The value is encoded first and its line
                                    ' breaks are then turned into <br /> tags, so the tags
                                    ' themselves are not escaped. CRLF is replaced before a lone
                                    ' CR or LF, so 'a\r\nb' gets one break, not two.
                                    If _EMRIPDynDto.CModule = "CASUALITY" Then
                                        ' GetSavedDataForControl looks the value up in the saved
                                        ' data by the row's EDN_SLNO. Every value-bearing case
                                        ' below uses this same lookup.
                                        Dim value As String = GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))
                                        If value.Trim() <> "" Then
                                            stb.AppendLine("<div id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                            stb.AppendLine(HtmlEncodeValue(value).Replace(vbNewLine, "<br />").Replace(vbCr, "<br />").Replace(vbLf, "<br />"))
                                            stb.AppendLine("</div>")
                                        End If
                                    Else

                                        stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                        stb.AppendLine("<div class='LeftDiv'>")
                                        stb.AppendLine(control)
                                        stb.AppendLine("</div>")
                                        stb.AppendLine("<div class='RightDiv'>")
                                        stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                        stb.AppendLine(HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))))
                                        stb.AppendLine("</label>")
                                        stb.AppendLine("</div>")
                                        stb.AppendLine("</div>")
                                    End If
                                ' Date, number and plain text boxes, like dropdowns and radio
                                ' lists further down, print the stored value as it is, encoded,
                                ' with no formatting or conversion.
                                Case "DATETEXTBOX"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))))
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                Case "NUMBERTEXTBOX"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))))
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                Case "TEXTBOX"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))))
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' The saved value holds two parts separated by '>'. The part
                                ' before the first '>' goes in the left half and the part after it
                                ' in the right half, so '120>follow up' shows '120' and 'follow
                                ' up'. Text after a second '>' is not shown. The split happens
                                ' before encoding, so the separator is the raw character.
                                Case "DBLTEXTAREA"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<div style='float: left; width: 50%; position: relative;'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")).Split(">")(0)))
                                    stb.AppendLine("</label></div>")
                                    stb.AppendLine("<div style='float: left; width: 50%; position: relative;'>")
                                    stb.AppendLine("<label id='" & "TextAreaFor_" & DivIDNo & "' name='" & "TextAreaFor_" & DivIDNo & "'>")
                                    Dim arrStr() As String = GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")).Split(">")
                                    ' With no '>' in the value the right label stays empty;
                                    ' without this guard, indexing the second part would throw.
                                    If arrStr.Length > 1 Then
                                        stb.AppendLine(HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")).Split(">")(1)))
                                    End If
                                    stb.AppendLine("</label></div>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' The saved value is expected as flag|text, and 'Y|mild' prints
                                ' 'Yes, mild'. Any other flag prints 'No, ' followed by the text.
                                ' A value with no '|' keeps the defaults and prints just 'No, '.
                                Case "CHECKTEXTBOX"
                                    Dim strVlaue As String
                                    Dim chk As String = "N"
                                    Dim val As String = ""

                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    strVlaue = GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))
                                    If Not String.IsNullOrEmpty(strVlaue) Then
                                        ' The guard keeps the second-part index from throwing on
                                        ' values that lack a '|'.
                                        If strVlaue.IndexOf("|") > -1 Then
                                            chk = strVlaue.Split("|")(0)
                                            val = strVlaue.Split("|")(1)
                                        End If
                                    End If


                                    stb.AppendLine("<span>" & control & "</span>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")


                                    If chk = "Y" Then
                                        stb.AppendLine("<label>Yes, " & HtmlEncodeValue(val) & "</label>")
                                    Else
                                        stb.AppendLine("<label>No, " & HtmlEncodeValue(val) & "</label>")
                                    End If
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' A saved '<T>' prints Yes and a saved '<F>' prints No. With
                                ' neither, for example when nothing was saved, the design default
                                ' in EDC_CONTROLDATA decides, and only '<T>' there gives Yes.
                                ' Button checkboxes below follow the same rule.
                                Case "NORMALCHECKBOX"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label>")
                                    If GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")) = "<T>" Then
                                        stb.AppendLine("Yes")
                                    ElseIf GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")) = "<F>" Then
                                        stb.AppendLine("No")
                                    Else
                                        Dim strNormalCheckBoxDesign As String = dtDynTree.Rows(i)("EDC_CONTROLDATA").ToString()
                                        If strNormalCheckBoxDesign = "<T>" Then
                                            stb.AppendLine("Yes")
                                        Else
                                            stb.AppendLine("No")
                                        End If
                                    End If
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                Case "BUTTONCHECKBOX"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label>")
                                    If GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")) = "<T>" Then
                                        stb.AppendLine("Yes")
                                    ElseIf GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")) = "<F>" Then
                                        stb.AppendLine("No")
                                    Else
                                        Dim buttonCheckBoxDesign As String = dtDynTree.Rows(i)("EDC_CONTROLDATA").ToString()
                                        If buttonCheckBoxDesign = "<T>" Then
                                            stb.AppendLine("Yes")
                                        Else
                                            stb.AppendLine("No")
                                        End If
                                    End If
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                Case "DROPDOWN"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))))
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' Predefined objects print content built from the patient rows. IP
                                ' pages use getCovertedDataIP with admission, date-range and visit
                                ' fields, and OP pages use getCovertedData. For any other OPIP the
                                ' inner div stays empty. The returned markup is appended without
                                ' encoding, and the caption column is hidden.
                                Case "OBJECT"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv' style='display:none;'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv' style='width:100%;'>")
                                    stb.AppendLine("<div id='" & DivIDNo & "' class='PreDefObjDiv Control'>")
                                    If _EMRIPDynDto.OPIP = "IP" Then
                                        stb.AppendLine(getCovertedDataIP(dtDynTree.Rows(i)("EDC_CONTROLDATA"), dtPtData, _EMRIPDynDto.CModule, _EMRIPDynDto.AdmitDate, _EMRIPDynDto.IpNo, _EMRIPDynDto.DoctorCode, _EMRIPDynDto.PtNo, _EMRIPDynDto.VisitSlNo, _EMRIPDynDto.FromDate, _EMRIPDynDto.ToDate))
                                    ElseIf _EMRIPDynDto.OPIP = "OP" Then
                                        stb.AppendLine(getCovertedData(dtDynTree.Rows(i)("EDC_CONTROLDATA"), dtPtData, _EMRIPDynDto.PtNo, _EMRIPDynDto.VisitSlNo, _EMRIPDynDto.DoctorCode))

                                    End If

                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' A static image: the file name comes from the design data in
                                ' EDC_CONTROLDATA, not from the saved entry, and is joined to
                                ' WebImagePath with '/'.
                                Case "IMAGE"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv' style='display:none;'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv' style='width:100%;'>")
                                    stb.AppendLine("<img id='" & DivIDNo & "' class='Image Control'")
                                    stb.AppendLine("src='" & hosSettingDto.WebImagePath & "/" & dtDynTree.Rows(i)("EDC_CONTROLDATA") & "' />")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' Editor and drawing images take their file name from the saved
                                ' entry instead, so each saved record shows its own image. An
                                ' empty saved value leaves the src as the bare path plus '/'.
                                ' Encoding also covers quotes, which keeps the value inside the
                                ' single-quoted attribute.
                                Case "IMAGEEDITOR", "IMAGEDRAW"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv' style='display:none;'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv' style='width:100%;'>")
                                    stb.AppendLine("<div style='position:relative;'>")
                                    stb.AppendLine("<img  id='" & DivIDNo & "' class='ImgEditor Control'")
                                    stb.AppendLine("src='" & hosSettingDto.WebImagePath & "/" & HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))) & "' />")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' Unlike the checkboxes, an option has no design default: anything
                                ' other than a saved '<T>' prints No.
                                Case "OPTION"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    If GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")).ToString() = "<T>" Then
                                        stb.AppendLine("Yes")
                                    Else
                                        stb.AppendLine("No")
                                    End If
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' The saved value is value|text, and this type prints the text
                                ' first. 'M|Male' shows 'Male, M', and a value with no '|' shows
                                ' ', M'.
                                Case "DROPDOWNFREETEXT"
                                    Dim objVal = GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))
                                    Dim val As String = objVal.ToString()
                                    Dim arr = val.Split("|")
                                    Dim ObjValue As String = arr(0)
                                    Dim ObjText As String = ""
                                    If arr.Length > 1 Then
                                        ObjText = arr(1)
                                    End If
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(ObjText) & ", " & HtmlEncodeValue(ObjValue))

                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' This uses the same value|text split but prints in stored order.
                                ' 'M|Male' shows 'M, Male', and a value with no '|' shows 'M, '.
                                Case "TEXTDROPDOWN"
                                    Dim objVal = GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))
                                    Dim val As String = objVal.ToString()
                                    Dim arr = val.Split("|")
                                    Dim ObjValue As String = arr(0)
                                    Dim ObjText As String = ""
                                    If arr.Length > 1 Then
                                        ObjText = arr(1)
                                    End If
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(ObjValue) & ", " & HtmlEncodeValue(ObjText))

                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                Case "RADIOBUTTONLIST"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO"))))
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' Selected items are stored '|'-separated and printed
                                ' comma-separated, so 'a|b|c' becomes 'a, b, c'.
                                Case "CHECKBOXLIST"
                                    Dim strRows As String = GetSavedDataForControl(dtDynData, dtDynTree.Rows(i)("EDN_SLNO")).ToString().Replace("|", ", ")
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    stb.AppendLine(HtmlEncodeValue(strRows))
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")

                                ' Prints an empty full-width div with the SeperatorDiv class and
                                ' its id. The caption column is hidden.
                                Case "SEPERATOR"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv' style='display:none;'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv' style='width:100%;'>")
                                    stb.AppendLine("<div  id='" & DivIDNo & "' name='" & DivIDNo & "' class='SeperatorDiv Control'></div>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' Labels show their fixed design text from EDC_CONTROLDATA,
                                ' inserted as markup without encoding, rather than any saved
                                ' value. A null design value leaves the label empty.
                                Case "LABEL"
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'>")
                                    stb.AppendLine("<label id='" & DivIDNo & "' name='" & DivIDNo & "'>")
                                    If Not IsDBNull(dtDynTree.Rows(i)("EDC_CONTROLDATA")) Then
                                        stb.AppendLine(dtDynTree.Rows(i)("EDC_CONTROLDATA").ToString())
                                    End If
                                    stb.AppendLine("</label>")
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("</div>")
                                ' A container opens only when the very next row names this row as
                                ' its parent. Its divfor_ wrapper is left open here and is closed
                                ' by the GetDivClosing entries on a later row. With no child next,
                                ' or on the last row, this row writes nothing at all.
                                Case "NEWDIV"
                                    If i + 1 <= dtDynTree.Rows.Count - 1 Then

                                        If Not IsDBNull(dtDynTree.Rows(i + 1)("EDN_PARENTSLNO")) AndAlso dtDynTree.Rows(i + 1)("EDN_PARENTSLNO") = dtDynTree.Rows(i)("EDN_SLNO") Then
                                            stb.AppendLine("<div id='" & "divfor_" & DivIDNo & "' class='" & "DivLabel" & " " & "LGBorder" & "'>")
                                            stb.AppendLine("<div class='DivHeader'>")
                                            stb.AppendLine("<table cellspacing='0' style='width:100%;text-align:left;' class='DivHeaderLabelTable'><tbody><tr style='background-color: #E7B1B1;'>")
                                            ' The header reads EDC_DESC straight from the row, so
                                            ' it stays visible in the casualty module where other
                                            ' captions are blanked.
                                            stb.AppendLine("<td class='TDisplay'><span style='float:Left;'>" & dtDynTree.Rows(i)("EDC_DESC") & "</span> </td>")
                                            stb.AppendLine("</tr></tbody></table></div>")
                                            ' Container styles are prefixed with '#divfor_' plus
                                            ' the slot number, so they target the wrapper opened
                                            ' above rather than a divLabel block.
                                            For Each item1 As String In arrStyle
                                                strStyleInc = item1
                                                If strStyleInc.Length > 0 Then
                                                    If strStyleInc.Trim().Length > 0 Then
                                                        If strStyleInc.Trim().Substring(strStyleInc.Trim().Length - 1, 1) = "|" Then
                                                            strStyleInc = strStyleInc.Remove(strStyleInc.Trim().Length - 1, 1)
                                                        End If
                                                    End If
                                                    javascriptCode = javascriptCode & "#divfor_" & dtDynTree.Rows(i)("EDN_SLNO") & " " & strStyleInc & vbNewLine
                                                End If
                                            Next
                                            ' Repeats the check that opened the container, so it
                                            ' moves straight to the next row. The generic style
                                            ' loop further down excludes containers in any case.
                                            If Not IsDBNull(dtDynTree.Rows(i + 1)("EDN_PARENTSLNO")) AndAlso dtDynTree.Rows(i)("EDN_SLNO") = dtDynTree.Rows(i + 1)("EDN_PARENTSLNO") Then
                                                Continue For
                                            End If
                                        End If
                                    End If
                                ' Opens a container like NEWDIV, but its header uses the caption
                                ' variable, so it is blank in the casualty module. The style text
                                ' is split on '?'. Pieces before it target '#divLabel' plus the
                                ' slot number, and pieces after it target '#divfor_' plus the slot
                                ' number. With no '?' in the style text, this row adds no CSS.
                                Case "JUMPCHECKBOX"
                                    If i + 1 <= dtDynTree.Rows.Count - 1 Then

                                        If Not IsDBNull(dtDynTree.Rows(i + 1)("EDN_PARENTSLNO")) AndAlso dtDynTree.Rows(i + 1)("EDN_PARENTSLNO") = dtDynTree.Rows(i)("EDN_SLNO") Then
                                            stb.AppendLine("<div id ='divfor_" & DivIDNo & "'" & " class='DivLabel  LGBorder'>")
                                            stb.AppendLine("<div class='DivHeader' class='display: block;'>")
                                            stb.AppendLine("<table cellspacing='0' class='DivHeaderLabelTable' width='100%' style='text-align:left;'><tbody>")
                                            stb.AppendLine("<tr style='background-color: #E7B1B1;'><td class='TDisplay'><span style='float:Left;'>" & control & "</span></td></tr>")
                                            stb.AppendLine("</tbody></table>")
                                            stb.AppendLine("</div>")

                                            Dim arrstylesubbox() As String = (dtDynTree.Rows(i)("EDC_CONTROLSTYLE") & "").ToString().Split("?")
                                            If arrstylesubbox.Length > 1 Then
                                                Dim arrStyleText As String = arrstylesubbox(0).ToString()
                                                For Each item As String In arrStyleText.Split("|")
                                                    strStyleInc = item
                                                    If strStyleInc.Length > 0 Then
                                                        If strStyleInc.Trim() <> "/*Style For Subbox Division */" Then
                                                            If strStyleInc.Trim().Length > 0 Then
                                                                If strStyleInc.Trim().Substring(strStyleInc.Trim().Length - 1, 1) = "|" Then
                                                                    strStyleInc = strStyleInc.Remove(strStyleInc.Trim().Length - 1, 1)
                                                                End If
                                                            End If
                                                            javascriptCode = javascriptCode & "#divLabel" & dtDynTree.Rows(i)("EDN_SLNO") & " " & strStyleInc & vbNewLine
                                                        End If
                                                    End If
                                                Next
                                            End If

                                            If arrstylesubbox.Length > 1 Then
                                                Dim arrStyleText As String = arrstylesubbox(1).ToString()
                                                For Each item As String In arrStyleText.Split("|")
                                                    strStyleInc = item
                                                    If strStyleInc.Length > 0 Then
                                                        If strStyleInc.Trim().Length > 0 Then
                                                            If strStyleInc.Trim().Substring(strStyleInc.Trim().Length - 1, 1) = "|" Then
                                                                strStyleInc = strStyleInc.Remove(strStyleInc.Trim().Length - 1, 1)
                                                            End If
                                                        End If
                                                        javascriptCode = javascriptCode & "#divfor_" & dtDynTree.Rows(i)("EDN_SLNO") & " " & strStyleInc & vbNewLine
                                                    End If
                                                Next
                                            End If

                                            If Not IsDBNull(dtDynTree.Rows(i + 1)("EDN_PARENTSLNO")) AndAlso dtDynTree.Rows(i)("EDN_SLNO") = dtDynTree.Rows(i + 1)("EDN_PARENTSLNO") Then
                                                Continue For
                                            End If
                                        End If


                                    End If

                                ' Embeds controls of another form. When the first row of the
                                ' current list names a parent form, that form's full control list
                                ' replaces _dtPriorControls, and the embedded subset is drawn from
                                ' it. This check always reads the list's first row, not the
                                ' current one.
                                Case "PRIORFORMCONTROL"

                                    If Not IsDBNull(dtDynTree.Rows(0)("EDN_PARENTFORM")) Then
                                        _dtPriorControls = GenerateTreeForType(dtDynTree.Rows(0)("EDN_PARENTFORM"), "")
                                    End If
                                    Dim drt As DataRow = (From drs As DataRow In _dtPriorControls.Select("EDN_SLNO='" & dtDynTree.Rows(i)("EDC_CONTROLDATA") & "'")).FirstOrDefault()
                                    stb.AppendLine("<div id='" & "divLabel" & DivIDNo & "' class='" & "divLabel" & "'>")
                                    stb.AppendLine("<div class='LeftDiv' style='display:none;'>")
                                    stb.AppendLine(control)
                                    stb.AppendLine("</div>")
                                    stb.AppendLine("<div class='RightDiv'  style='width:100%;padding:0px;'>")
                                    ' An empty prior list embeds nothing and only closes the two
                                    ' wrappers opened above.
                                    If _dtPriorControls.Rows.Count > 0 Then
                                        Dim EdnType As String = dtDynTree.Rows(0)("EDN_PARENTFORM").ToString()
                                        Dim FormAction As String = "Other"
                                        ' The embedded form's action is the EDC_CONTROLDATA of its
                                        ' PageStartFor_ row. It is 'Other' when that row is absent
                                        ' or the field is null.
                                        drt = (From drs As DataRow In _dtPriorControls.Select("EDC_DESC='PageStartFor_" & dtDynTree.Rows(0)("EDN_PARENTFORM") & "'")).FirstOrDefault()
                                        If Not IsNothing(drt) Then
                                            FormAction = IIf(IsDBNull(drt("EDC_CONTROLDATA")), "Other", drt("EDC_CONTROLDATA"))
                                        End If
                                        Dim PriorPage As Boolean = True
                                        ' EMC_TYPE of the first prior row picks the page kind: 'I'
                                        ' gives IP, 'O' gives OP, and anything else or null gives
                                        ' 'OR'. For 'OR' no IP number or visit is copied, and the
                                        ' nested call fetches no patient rows.
                                        Dim OPIP As String = If(IsDBNull(_dtPriorControls.Rows(0)("EMC_TYPE")), "OR", If(_dtPriorControls.Rows(0)("EMC_TYPE").ToString() = "I", "IP", If(_dtPriorControls.Rows(0)("EMC_TYPE").ToString() = "O", "OP", "OR")))
                                        ' A fresh DTO carries over only the doctor, the patient
                                        ' and the admission date. IcnSlno and DFC_SLNO start empty
                                        ' and are filled only from PriorIcnSlno below.
                                        Dim EMRIPDynDto As New EMRIPDynamicPageGenerationDto
                                        EMRIPDynDto.EdnType = EdnType
                                        EMRIPDynDto.DoctorCode = _EMRIPDynDto.DoctorCode
                                        EMRIPDynDto.PtNo = _EMRIPDynDto.PtNo
                                        EMRIPDynDto.IcnSlno = ""
                                        EMRIPDynDto.DFC_SLNO = ""

                                        If OPIP = "IP" Then
                                            EMRIPDynDto.IpNo = _EMRIPDynDto.IpNo
                                            EMRIPDynDto.OPIP = "IP"
                                            EMRIPDynDto.VisitSlNo = ""
                                        ElseIf OPIP = "OP" Then
                                            EMRIPDynDto.IpNo = ""
                                            EMRIPDynDto.OPIP = "OP"
                                            EMRIPDynDto.VisitSlNo = _EMRIPDynDto.VisitSlNo
                                        Else
                                            EMRIPDynDto.OPIP = "OR"
                                        End If


                                        EMRIPDynDto.FormAction = FormAction
                                        EMRIPDynDto.AdmitDate = _EMRIPDynDto.AdmitDate
                                        ' Either prior key, PriorIcnSlno or PriorOpnKey, clears
                                        ' PriorPage. PriorPage is passed on as GetLastEntry, so
                                        ' the nested call asks for the latest entry only when
                                        ' neither key is set.
                                        If _EMRIPDynDto.PriorIcnSlno.Trim().Length > 0 Then
                                            EMRIPDynDto.IcnSlno = _EMRIPDynDto.PriorIcnSlno.Trim()
                                            EMRIPDynDto.DFC_SLNO = _EMRIPDynDto.PriorIcnSlno.Trim()
                                            PriorPage = False
                                        End If
                                        If _EMRIPDynDto.PriorOpnKey.Trim().Length > 0 Then
                                            EMRIPDynDto.OpnKey = _EMRIPDynDto.PriorOpnKey.Trim()
                                            PriorPage = False
                                        End If
                                        ' EDC_CONTROLDATA here holds the selection passed to
                                        ' GetPriorFormControlsAsDatatable. A blank or null value
                                        ' embeds nothing and only closes the wrappers.
                                        Dim FormControl As String = IIf(IsDBNull(dtDynTree.Rows(i)("EDC_CONTROLDATA")), "", dtDynTree.Rows(i)("EDC_CONTROLDATA"))
                                        If FormControl.Trim().Length > 0 Then
                                            ' Copy followed by Clear gives an empty table with the
                                            ' prior list's columns. It is handed to
                                            ' GetPriorFormControlsAsDatatable together with the
                                            ' full list.
                                            Dim dtSelectedControls As DataTable = _dtPriorControls.Copy()
                                            dtSelectedControls.Clear()

                                            Dim dt As DataTable = GetPriorFormControlsAsDatatable(FormControl, _dtPriorControls, dtSelectedControls)
                                            If dt.Rows.Count > 0 Then
                                                ' Recursive call: the non-empty subset is used
                                                ' directly as the control list, and Discription is
                                                ' empty so full HTML comes back. A failure inside
                                                ' returns an empty string rather than throwing.
                                                ' Removing 'DivHeader' strips that class from the
                                                ' nested headers and also shortens
                                                ' 'DivHeaderLabelTable' to 'LabelTable'.
                                                Dim strHTML As String = LoadHTMLForDynamicPagePrint(EMRIPDynDto, dt, PriorPage, "")
                                                strHTML = strHTML.Replace("DivHeader", "")
                                                stb.AppendLine(strHTML)
                                                ' Every branch of this case closes the RightDiv and
                                                ' divLabel opened above, so the nesting depth stays
                                                ' balanced whether or not anything was embedded.
                                                stb.AppendLine("</div>")
                                                stb.AppendLine("</div>")
                                            Else
                                                stb.AppendLine("</div>")
                                                stb.AppendLine("</div>")
                                            End If
                                        Else
                                            stb.AppendLine("</div>")
                                            stb.AppendLine("</div>")
                                        End If
                                    Else
                                        stb.AppendLine("</div>")
                                        stb.AppendLine("</div>")
                                    End If
                            End Select

                        End If


                        ' The last row has no following row to trigger the closing check, so
                        ' containers listed against its own slot number are closed right after it.
                        If i = dtDynTree.Rows.Count - 1 Then
                            For Each strItem In arrDivClosing

                                Dim strText As String = strItem.ToString()
                                Dim arrText() As String = strText.Split("|")
                                If arrText.Length > 1 Then
                                    strDivClosingCheck = arrText(1)
                                    If dtDynTree.Rows(i)("EDN_SLNO").ToString().Trim() = strDivClosingCheck.ToString().Trim() Then
                                        stb.AppendLine("</div>")
                                    End If
                                End If
                            Next
                        End If
                        ' Non-container controls turn each '|' piece of their style text into a
                        ' rule for their divLabel block. Style 'x|y' on slot 42 adds '#divLabel42
                        ' x' and '#divLabel42 y'. Containers added their own selectors in their
                        ' cases.
                        If dtDynTree.Rows(i)("EDC_CONTROLTYPE").ToString() <> "NEWDIV" And dtDynTree.Rows(i)("EDC_CONTROLTYPE").ToString() <> "JUMPCHECKBOX" Then
                            For Each item1 As String In arrStyle
                                strStyleInc = item1
                                If strStyleInc.Length > 0 Then
                                    If strStyleInc.Trim().Length > 0 Then
                                        If strStyleInc.Trim().Substring(strStyleInc.Trim().Length - 1, 1) = "|" Then
                                            strStyleInc = strStyleInc.Remove(strStyleInc.Trim().Length - 1, 1)
                                        End If
                                    End If
                                    javascriptCode = javascriptCode & "#divLabel" & DivIDNo & " " & strStyleInc & vbNewLine
                                End If
                            Next
                        End If
                    End If


                Next
                ' Collected CSS is written once, as a single style element inside the outer
                ' wrapper, and only when some row added any. The runat attribute is plain text in
                ' the output.
                If javascriptCode <> "" Then
                    stb.AppendLine("<style runat='server' type='text/css'>")
                    stb.AppendLine(javascriptCode)
                    stb.AppendLine(" </style>")
                End If

            End If
            stb.AppendLine("")
            ' Closes the page wrapper opened at the start, so the user footer below sits outside
            ' it.
            stb.AppendLine("</div>")
            ' The footer naming the doctor and the entering user comes from the first saved data
            ' row. It appears only when the hospital setting enables it and an entry exists. Its
            ' own Try means a missing DOC_NAME or UserName column drops the footer but keeps the
            ' page.
            If hosSettingDto.ShowUserLog = True And dtDynData.Rows.Count > 0 Then
                Try
                    Dim DocName As String = ""
                    Dim UserName As String = ""
                    If Not IsDBNull(dtDynData.Rows(0)("DOC_NAME")) Then
                        DocName = dtDynData.Rows(0)("DOC_NAME")
                    Else
                        DocName = ""
                    End If
                    If Not IsDBNull(dtDynData.Rows(0)("UserName")) Then
                        UserName = dtDynData.Rows(0)("UserName")
                    Else
                        UserName = ""
                    End If

                    stb.AppendLine("<div style='float:right;color:black' class='clsUsername'>For. " & HtmlEncodeValue(DocName) & "<br />  Entered by : " & HtmlEncodeValue(UserName) & "</div>")
                Catch ex As Exception

                End Try
            End If

            ' Nested prior-form calls also end here, so an embedded form brings its own style
            ' block and, when enabled, its own footer into the outer page.
            objectReturn = stb.ToString()
            strDiscriptor = objectReturn
            Return strDiscriptor
        Catch ex As Exception
            ' Any failure is logged with the method name through SaveTextToFile, and the caller
            ' gets an empty string rather than a partial page.
            genFunction.SaveTextToFile("LoadHTMLForDynamicPagePrint:" + ex.Message)
            Dim strDiscriptor As String = ""
            Return strDiscriptor
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Encodes any value as HTML text. Nothing and DBNull become an empty string, and anything else
    ''' goes through ToString and WebUtility.HtmlEncode, so 'a&lt;b &amp; c' becomes 'a&amp;lt;b
    ''' &amp;amp; c'. Taking Object lets callers pass DataRow fields and lookup results straight in.
    ''' </summary>
    Private Function HtmlEncodeValue(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return System.Net.WebUtility.HtmlEncode(value.ToString())
    End Function

End Class
