' Builds server-side HTML controls that display dynamic clinical page data. CreateNewTableRow
' makes one table row: either a full-width heading, or a label cell paired with a value cell that
' holds HTML-encoded text with line breaks or an image. GetHTMLDataForDynamicDisplay reads the
' master page list and reorders it so certain sections come first. It then fetches each page
' type's save points and appends one rendered block per page to an outer div, adding a placeholder
' when History is empty. Both methods log any exception through AppSettings and return Nothing
' rather than throw.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Linq.Enumerable
Imports System.Web.UI

Partial Public Class EMRIPDynamicPageDisplayBLL

    ''' <summary>
    ''' With HeadCell set, the row holds one bold cell that spans three columns and shows _desc.
    ''' Otherwise it holds a description cell at 25% width and a value cell at 70%.
    ''' </summary>
    Public Function CreateNewTableRow(ByVal _Slno As String, ByVal _desc As String, ByVal _Remark As String, Optional ByVal HeadCell As Boolean = False, Optional ByVal forDiv As Boolean = False, Optional ByVal sImagePath As String = "") As System.Web.UI.HtmlControls.HtmlTableRow
        ' Created outside the Try so the Catch block can log through it.
        Dim appsetting As New AppSettings
        Try
            ' Fixed to "Initial Visit" here, so each check against it below takes the Initial
            ' Visit path, which uses pre-line white space to keep the text's own line breaks.
            Dim Result As String = "Initial Visit"
            Dim _SRRemarkCell As New System.Web.UI.HtmlControls.HtmlTableCell
            Dim Row As System.Web.UI.HtmlControls.HtmlTableRow
            ' Copy of the remark taken before the swap below can clear _Remark. The image branch
            ' builds its src from this copy.
            Dim sRemark As String = _Remark
            If HeadCell = True Then
                Row = New System.Web.UI.HtmlControls.HtmlTableRow
                _SRRemarkCell = New System.Web.UI.HtmlControls.HtmlTableCell
                _SRRemarkCell.ColSpan = 3
                ' forDiv picks the HeadRow class with a grey background; otherwise the row gets
                ' the SubRow class and no background.
                If forDiv = True Then
                    Row.Attributes.Add("class", "HeadRow")
                    _SRRemarkCell.Attributes.Add("style", "color:#000203;font-weight:bold;text-align:left;padding:5px;background-color: rgb(230, 230, 230);")
                Else
                    Row.Attributes.Add("class", "SubRow")
                    _SRRemarkCell.Attributes.Add("style", "color:#000203;font-weight:bold;text-align:left;padding:5px;")

                End If

                _SRRemarkCell.InnerText = _desc

                Row.Controls.Add(_SRRemarkCell)

            Else
                Row = New System.Web.UI.HtmlControls.HtmlTableRow
                Row.Attributes.Add("class", "DataSetRow")
                ' With no image and an empty description, the remark moves into the first cell and
                ' the second cell is left empty. For example, ("", "Stable") shows "Stable" in the
                ' 25% cell.
                If Result = "Initial Visit" And sImagePath = "" AndAlso _desc = "" Then
                    _desc = _Remark
                    _Remark = ""
                End If

                _SRRemarkCell = New System.Web.UI.HtmlControls.HtmlTableCell
                _SRRemarkCell.Style.Add("word-break", "break-word")
                _SRRemarkCell.InnerText = _desc
                _SRRemarkCell.Width = "25%"
                If Result = "Initial Visit" Then
                    _SRRemarkCell.Width = "25%"
                    _SRRemarkCell.Style.Add("white-space", "pre-line")
                Else
                    _SRRemarkCell.Style.Add("white-space", "normal")
                End If

                Row.Controls.Add(_SRRemarkCell)



                _SRRemarkCell = New System.Web.UI.HtmlControls.HtmlTableCell
                _SRRemarkCell.Style.Add("word-break", "break-word")

                If Result = "Initial Visit" Then
                    _SRRemarkCell.Style.Add("white-space", "pre-line")
                Else
                    _SRRemarkCell.Style.Add("white-space", "normal")
                End If

                ' An image path turns the remark into a file name: path "img" and remark "a.png"
                ' give src "img/a.png".
                If sImagePath <> "" Then
                    Dim himage As New System.Web.UI.HtmlControls.HtmlImage()
                    himage.Attributes.Add("src", sImagePath & "/" & sRemark)
                    _SRRemarkCell.Controls.Add(himage)
                Else
                    ' The remark is HTML-encoded first, then CRLF, lone CR and lone LF each become
                    ' a <br />. CRLF is replaced first so that "a"+CRLF+"b" gives one break, not
                    ' two.
                    _SRRemarkCell.InnerHtml = System.Web.HttpUtility.HtmlEncode(_Remark).Replace(Convert.ToChar(13) + Convert.ToChar(10), "<br />").Replace(Convert.ToChar(13), "<br />").Replace(Convert.ToChar(10), "<br />")
                End If
                _SRRemarkCell.Width = "70%"
                Row.Controls.Add(_SRRemarkCell)
            End If

            Return Row
        Catch ex As Exception
            ' Failures are written to the log file and Nothing is returned, so callers must check
            ' the result before adding it to a page.
            appsetting.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mode, sEdnType and CallFrom select the master page list. _ipNo, _ForDate, opnKey and DoCode
    ''' are passed through to the save-point lookup.
    ''' </summary>
    Public Function GetHTMLDataForDynamicDisplay(ByVal _ipNo As String, ByVal Mode As String, ByVal _ForDate As Date, Optional ByVal DoCode As String = "", Optional ByVal CallFrom As String = "", Optional ByVal TreatForm As String = "", Optional ByVal opnKey As String = "", Optional ByVal sEdnType As String = "") As System.Web.UI.HtmlControls.HtmlGenericControl
        Try

            Dim dtMasterList As New DataTable
            Dim dtMasterListSavepoint As New DataTable
            Dim dtMasterListtoBeUsed As DataTable
            Dim bIsClassicClinicalNotes As Boolean = False
            Dim oSettingBLL As New SettingsBLL
            Dim odrDoc As New Cylaza.Sysatro.CAS.Core.DoctorSettingsDto

            ' A doctor's settings are loaded only when a doctor code is given. Without one,
            ' sentence display stays off and the new, empty DTO supplies EnableTextSelection.
            If Not String.IsNullOrEmpty(DoCode) Then
                odrDoc = oSettingBLL.GetDoctorSettings(DoCode)
                bIsClassicClinicalNotes = odrDoc.DynamicPageInSentencDisplay
            End If

            Dim _totalhtmldiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")

            dtMasterList = GetMasterPageListDesign(Mode, sEdnType, CallFrom)

            ' Clone copies only the columns, so the ordered list starts empty and rows are
            ' imported into it in display order.
            dtMasterListtoBeUsed = dtMasterList.Clone

            ' These four blocks put History, Assessment & Plan, Subjective and Initial Visit /
            ' Reassessment first, in that order, wherever they sit in the master list.
            If dtMasterList.[Select]("PageLabel='History'").Count > 0 Then
                For Each dr As DataRow In dtMasterList.[Select]("PageLabel='History'")
                    dtMasterListtoBeUsed.ImportRow(dr)
                Next
            End If

            If dtMasterList.[Select]("PageLabel='Assessment & Plan'").Count > 0 Then
                For Each dr As DataRow In dtMasterList.[Select]("PageLabel='Assessment & Plan'")
                    dtMasterListtoBeUsed.ImportRow(dr)
                Next
            End If

            If dtMasterList.[Select]("PageLabel='Subjective'").Count > 0 Then
                For Each dr As DataRow In dtMasterList.[Select]("PageLabel='Subjective'")
                    dtMasterListtoBeUsed.ImportRow(dr)
                Next
            End If

            If dtMasterList.[Select]("PageLabel='Initial Visit / Reassessment'").Count > 0 Then
                For Each dr As DataRow In dtMasterList.[Select]("PageLabel='Initial Visit / Reassessment'")
                    dtMasterListtoBeUsed.ImportRow(dr)
                Next
            End If

            ' The remaining labels follow in order of first appearance. On the first row of a
            ' label, every row with that label is imported at once, and the Count = 0 check skips
            ' its later rows. For example, labels Vitals, Notes, Vitals become Vitals, Vitals,
            ' Notes.
            For Each drmasterList As DataRow In dtMasterList.Rows
                If drmasterList("PageLabel") <> "History" And drmasterList("PageLabel") <> "Subjective" And drmasterList("PageLabel") <> "Assessment & Plan" And drmasterList("PageLabel") <> "Initial Visit / Reassessment" Then
                    If dtMasterListtoBeUsed.[Select]("PageLabel='" & drmasterList("PageLabel") & "'").Count = 0 Then
                        For Each dr1 As DataRow In dtMasterList.[Select]("PageLabel='" & drmasterList("PageLabel") & "'")
                            dtMasterListtoBeUsed.ImportRow(dr1)
                        Next
                    End If
                End If
            Next

            For Each drmasterToBeUsed As DataRow In dtMasterListtoBeUsed.Rows
                Dim bIsHistory As Boolean = False
                ' History and Initial Visit / Reassessment pages, and any page when CallFrom is
                ' "HISTORY", are looked up with bIsHistory set.
                If drmasterToBeUsed("PageLabel") = "History" Or drmasterToBeUsed("PageLabel") = "Initial Visit / Reassessment" Then
                    bIsHistory = True
                Else
                    bIsHistory = False
                End If

                If CallFrom = "HISTORY" Then
                    bIsHistory = True
                End If

                dtMasterListSavepoint = GetListOfSavePointForPageType(_ipNo, drmasterToBeUsed("PageType"), _ForDate, Mode, CallFrom, bIsHistory, opnKey, DoCode)
                If dtMasterListSavepoint.Rows.Count > 0 Then
                    ' The doctor's sentence-display setting chooses the renderer. The dashboard
                    ' version receives the page label in upper case and also gets TreatForm.
                    If bIsClassicClinicalNotes Then
                        _totalhtmldiv.Controls.Add(CreateDashBoardForDisplayInSentence(_ipNo, drmasterToBeUsed("PageLabel"), GetPageDesign(drmasterToBeUsed("PageType").ToString), dtMasterListSavepoint, False, CallFrom, Mode, odrDoc.EnableTextSelection))
                    Else
                        _totalhtmldiv.Controls.Add(CreateDashBoardForPageType(_ipNo, drmasterToBeUsed("PageLabel").ToString.ToUpper, GetPageDesign(drmasterToBeUsed("PageType").ToString), dtMasterListSavepoint, False, CallFrom, Mode, odrDoc.EnableTextSelection, TreatForm))
                    End If
                Else

                    ' With no save points, only the History page gets a placeholder, and only when
                    ' CallFrom is empty; other empty pages add nothing.
                    If String.IsNullOrEmpty(CallFrom) Then
                        If drmasterToBeUsed("PageLabel") = "History" Then
                            ' The placeholder is a "History" link styled to sit beside the
                            ' heading, a hidden panel reading "History Not Found", and a clearing
                            ' div.
                            Dim _OuterMostDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")

                            Dim _divEventHistory As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            _divEventHistory.InnerHtml = "History"
                            _divEventHistory.Attributes.Add("class", "DivEvHistory DivShowHistory")
                            _divEventHistory.Attributes.Add("style", "margin-left:100px;margin-top:-34px;")
                            _divEventHistory.Attributes.Add("title", "Click here to view history")
                            _OuterMostDiv.Controls.Add(_divEventHistory)

                            Dim _divPrehistory As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            _divPrehistory.Attributes.Add("class", "TSDashBoard LGBorder LGShadow W98 divHistory")
                            _divPrehistory.Attributes.Add("style", "display:none;")
                            _divPrehistory.InnerText = "History Not Found"
                            _OuterMostDiv.Controls.Add(_divPrehistory)

                            Dim _divClear As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            _divClear.Attributes.Add("class", "Clear")
                            _OuterMostDiv.Controls.Add(_divClear)

                            _totalhtmldiv.Controls.Add(_OuterMostDiv)
                        End If
                    End If
                End If
            Next

            ' The div holds one block per page that had save points, plus any History placeholder;
            ' it may be empty.
            Return _totalhtmldiv
        Catch ex As Exception
            Dim appsetting As New AppSettings
            appsetting.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        End Try
    End Function

End Class
