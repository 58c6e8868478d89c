Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Text
Imports System.Web
Imports System.Web.UI.HtmlControls

Partial Public Class EMRIPDynamicPageDisplayBLL

    ''' <summary>
    ''' Builds one dashboard block for a page type: a heading, then for each save point an optional
    ''' time caption, a table of saved values and an optional user line. It returns _MainDiv
    ''' wrapping the block for the History section when Callfrom is empty, the block itself
    ''' otherwise, and Nothing after any exception. Design rows are normally rendered as numbered
    ''' table rows. A JUMPCHECKBOX or NEWDIV marked "&lt;S&gt;" instead opens a group whose deeper
    ''' rows are folded into one narrative sentence.
    ''' </summary>
    Private Function CreateDashBoardForPageType(ByVal IpNo As String, ByVal _DivLabelHead As String, ByVal _dtPageDesignForType As DataTable, ByVal _dtListOfDataSavePoints As DataTable, Optional ByVal SingleEntry As Boolean = False, Optional ByVal Callfrom As String = "", Optional ByVal _mode As String = "IP", Optional ByVal TextSelection As Boolean = False, Optional ByVal FromTreat As String = "")
        ' Used only by the Catch block, which writes the method name, the exception message and
        ' the exception source through SaveTextToFile before Nothing is returned.
        Dim _oAppSettings As New AppSettings
        ' This fresh instance is replaced by the GetHospitalSettings result near the start of the
        ' Try block, so image rows read WebImagePath from the loaded settings rather than from
        ' this object.
        Dim _HospitalSettingsDto As New HospitalSettingsDto
        ' Source of the hospital settings read once per call. The ShowUserLog flag for the user
        ' line is read separately, through SettingsDAL, for each save point with data.
        Dim _oSettingsBLL As New SettingsBLL
        ' _ICPhysicalNo is a 0/1 flag. It turns to 1 when checkbox 10253 is checked, and from then
        ' on the NEWLABEL rows 10256 and 10259 show as blank rows for the rest of that save point.
        Dim _ICPhysicalNo, _LocationsP, _OtherRemarksP As Integer
        ' Outer wrapper, returned only for the main History section, that is, an empty Callfrom
        ' with the heading History. It then holds the clickable heading, a clearing div and
        ' _HeadData, in that order.
        Dim _MainDiv As HtmlGenericControl
        ' Block returned in every other case. It holds the optional h4 heading followed by _Div,
        ' which carries all save point content.
        Dim _HeadData As HtmlGenericControl
        ' Heading texts stored by NEWLABEL rows in Initial Visit / Reassessment: _CCPStrtt from
        ' 10286, _DescriptionROG from 10301, _RowCard from 10342, _RowMu from 10352 and
        ' _CCPAscites from 10262. Combined rows read them later in the same save point, so an
        ' empty value here means the label row had not yet been seen.
        Dim _CCPStrtt, _DescriptionROG, _RowCard, _RowMu, _CCPAscites As String
        ' Content container inside _HeadData. It receives the Description/Remarks header table
        ' first, then for each save point its caption, its table and its user line, in the order
        ' they are built.
        Dim _Div As HtmlGenericControl
        ' First holds the Description/Remarks header, then is replaced by a new table for each
        ' save point. Every row added during the design loop, including flushed narrative groups,
        ' goes to whichever table is current at that moment.
        Dim _Table As HtmlTable
        ' Row of the open narrative group. A new instance is made each time a group opens, and the
        ' flush code adds it to the current table once the group's sentence is complete.
        Dim _TableRow As HtmlTableRow
        ' Cell that receives the group's collected HTML as InnerHtml when the group is flushed,
        ' and is then given a colspan of 3.
        Dim _TableCell As HtmlTableCell
        ' Header row with the Description and Remarks cells. It is built only outside Initial
        ' Visit / Reassessment.
        Dim _HeadRow As HtmlTableRow
        ' Reused for both header cells. Each New replaces the reference after the previous cell
        ' has already been added to the row, so both cells stay in place.
        Dim _NewTableCellH As HtmlTableCell
        Dim UserName As String
        ' Reused for each time caption and for each user line. Every use creates a new div before
        ' adding it to _Div, so earlier captions are not overwritten.
        Dim _CreateDiv As HtmlGenericControl
        Dim _TimeN As String

        ' Number of parts from splitting JUMPCHECKBOX EDC_CONTROLDATA on "|". A value above 1 is
        ' required before the second part is read, which keeps the index in range.
        Dim _iCompF As Integer

        ' LEVEL of the row that opened the current narrative group, or 0 when none is open. The
        ' flush check uses >=, so a design row with LEVEL 0 or below also enters the flush branch
        ' while no group is open. It then only clears the flags, because _CCSubHead is False and
        ' no row is written.
        Dim _HisCleanC As Integer
        Dim _CCN As String
        Dim _CCYES As String
        ' HTML text of the open narrative group. Opening a group resets it to that group's lead-in
        ' text, and every matching design row inside the group appends to it until the flush
        ' writes it out.
        Dim _CCData As String
        ' Set to True once a saved value has been appended to _CCData. The flush writes the group
        ' row only while it is True, so a group made only of labels leaves no trace.
        Dim _CCSubHead As Boolean

        ' Parts of a JUMPCHECKBOX row's EDC_CONTROLDATA, split on "|". Only the second part is
        ' tested, and only against "<S>".
        Dim _CParameter() As String
        ' 0/1 flag set when checkbox 10135 is checked. While it is 1, checked boxes 10136 to 10138
        ' add blank rows instead of Yes rows.
        Dim _ICPhNA As Integer
        ' Descriptions built by checked boxes in Initial Visit / Reassessment. Each is later shown
        ' in the description column of its paired TEXTAREASMALL row. _ICPhysical and
        ' _ADPInvestigation are rebuilt from several parts; each of the others holds one "Label:
        ' Yes" string.
        Dim _ICPhysical, _ICPhysicalRR, _ICPhysicalNN, _ICPhysicalExamination, _ICPhysicalER, _ICPhysicalSD, _ADPInvestigation, _NonMCH, _NonMCSH, _NonMPR, _NonMPSH, _NonMD As String
        ' Parts of the combined descriptions. The first three come from 10287, 10288 and 10289 and
        ' feed _ICPhysical. The last two come from 10302 and 10303 and feed _ADPInvestigation.
        Dim _ADPRefBeforeY, _ADPRefBefore, _ADPOutComeY, _ICPhysicalRectalY, _ICTableDY As String
        ' _NonCommon and _NonFluidCollect are the parts from checkboxes 10353 and 10354. They are
        ' joined into _DescriptionT under the _RowMu heading once both ids have been seen.
        Dim _NonCommon, _NonFluidCollect, _DescriptionT As String
        ' _CCPartialL, _CCTotalL and _CCBandL are the parts from checkboxes 10343, 10344 and
        ' 10345. They are joined into _DescriptionM under the _RowCard heading once all three have
        ' been seen.
        Dim _CCPartialL, _CCTotalL, _CCBandL, _DescriptionM As String
        ' _TimeAge and _DescriptionAgeL hold the value and label of DROPDOWNLISTS 10446. DROPDOWN
        ' 10447 sets _DescriptionAge and joins it after _TimeAge into _DescriptionAgeR.
        Dim _TimeAge, _DescriptionAge, _DescriptionAgeR, _DescriptionAgeL As String

        ' Each triplet holds a TEXTAREASMALL row's stored text, its label, and the "Label: text"
        ' value built from those two. This one serves id 10290.
        Dim _ICPhysicalCStr, _ICPhysicalCHead, _ICPhyCFinal As String
        ' The triplets from here down serve ids 10292, 10294, 10296, 10298, 10300, 10304, 10571,
        ' 10574, 10577, 10580 and 10583, in that order.
        Dim _ICPhysicalRRStr, _ICPhysicalRRHead, _ICPhyRRFinal As String
        Dim _ICPhysicalNNStr, _ICPhysicalNNHead, _ICPhyNNFinal As String
        Dim _ICPhysicalExaminationStr, _ICPhysicalExaminationHead, _ICPhyExaminationFinal As String
        Dim _ICPhysicalERStr, _ICPhysicalERHead, _ICPhyERFinal As String
        Dim _ICPhysicalSDStr, _ICPhysicalSDHead, _ICPhySDFinal As String
        Dim _ADPInvestigationStr, _ADPInvestigationHead, _ADPInvestigationFinal As String
        Dim _NonMCHStr, _NonMCHHead, _NonMCHFinal As String
        Dim _NonMCSHStr, _NonMCSHHead, _NonMCSHFinal As String
        Dim _NonMPRStr, _NonMPRHead, _NonMPRFinal As String
        Dim _NonMPSHStr, _NonMPSHHead, _NonMPSHFinal As String
        Dim _NonMDStr, _NonMDHead, _NonMDFinal As String

        ' _rowCountU is the number passed to the next data row. The other five are 0/1 flags
        ' marking which ids of a combined set have been seen: UP, UT and UB for 10343 to 10345,
        ' and UC and UF for 10353 and 10354.
        Dim _rowCountU, _rowCountUP, _rowCountUT, _rowCountUB, _rowCountUC, _rowCountUF As Integer
        ' True while a narrative group is open. Design rows are then folded into _CCData instead
        ' of becoming table rows of their own.
        Dim IpChiefComp As Boolean

        ' State of the hiding pass. IHead and DataHead track a pending HeadRow and its index;
        ' LastHead and LastPos track a pending SubRow and its index.
        Dim IHead, LastHead As Boolean
        Dim DataHead, LastPos As Integer
        ' Class of the row being checked in the hiding pass.
        Dim rowType As String


        ' One Try covers the whole build. A failure in any save point or design row therefore
        ' discards everything built so far, not just the failing part.
        Try
            ' These strings hold headings and parts for the Initial Visit / Reassessment combined
            ' rows. They are cleared here and again for each save point.
            _ICPhysicalNo = 0 : _CCPStrtt = "" : _DescriptionROG = "" : _RowCard = "" : _RowMu = ""
            _LocationsP = 0 : _OtherRemarksP = 0
            _CCPAscites = ""

            'Initial Visit / Reassessment part
            _ICPhysical = "" : _ICPhysicalRR = "" : _ICPhysicalNN = "" : _ICPhysicalExamination = "" : _ICPhysicalER = "" : _ICPhysicalSD = "" : _ADPInvestigation = "" : _NonMCH = ""
            _NonMCSH = "" : _NonMPR = "" : _NonMPSH = "" : _NonMD = ""
            _TimeAge = "" : _DescriptionAge = "" : _DescriptionAgeR = "" : _DescriptionAgeL = ""
            ' Must start at 0, so 10136 to 10138 show normally until 10135 is checked.
            _ICPhNA = 0
            _ADPOutComeY = "" : _ADPRefBefore = "" : _ADPRefBeforeY = "" : _ICPhysicalRectalY = "" : _ICTableDY = "" : _NonCommon = ""
            _NonFluidCollect = "" : _DescriptionT = "" : _DescriptionM = "" : _CCBandL = "" : _CCTotalL = "" : _CCPartialL = ""

            ' All seen flags start at 0, so a combined row needs every id of its set to appear
            ' within the same save point.
            _rowCountUP = 0 : _rowCountUT = 0 : _rowCountUB = 0 : _rowCountUC = 0 : _rowCountUF = 0


            ' When any design row has a null EDN_TEMPLATESLNO, only those rows are kept, sorted by
            ' rownum; otherwise the table is used unfiltered and in its given order. The Count
            ' check is needed because CopyToDataTable throws on an empty row set. Row order
            ' matters below, since several Initial Visit rows read values stored by earlier rows.
            If _dtPageDesignForType.Select("EDN_TEMPLATESLNO is null").Count > 0 Then
                ' The sort expression orders the kept rows by ascending rownum. CopyToDataTable
                ' builds a new table and only the local parameter is pointed at it, so the
                ' caller's table keeps all its rows.
                _dtPageDesignForType = _dtPageDesignForType.Select("EDN_TEMPLATESLNO is null", "rownum").CopyToDataTable()
            End If

            ' Hospital settings are read once here; WebImagePath from them is used for image rows.
            _HospitalSettingsDto = _oSettingsBLL.GetHospitalSettings()

            ' Created on every call, but filled and returned only for the main History section.
            _MainDiv = New HtmlGenericControl("div")


            ' The clickable History heading is built only for the main History section, that is,
            ' when Callfrom is empty.
            If String.IsNullOrEmpty(Callfrom) AndAlso _DivLabelHead = "History" Then
                ' Clickable heading div for History. Its label is set through InnerHtml, so the
                ' heading text is written into the page as HTML.
                Dim hishead As New HtmlGenericControl("div")
                hishead.InnerHtml = _DivLabelHead
                hishead.Attributes.Add("class", "DivEvHistory DivShowHistory")
                ' The left margin shifts the heading right, and the negative top margin lifts it
                ' up by 47 pixels toward the content above it.
                hishead.Attributes.Add("style", "margin-left:100px;margin-top:-47px;")
                hishead.Attributes.Add("title", "Click here to view history")
                ' The clickable div sits inside an h4 with a white background, and that h4 is what
                ' goes into _MainDiv.
                Dim history As New HtmlGenericControl("h4")
                history.Attributes.Add("style", "background-color:white")
                history.Controls.Add(hishead)
                _MainDiv.Controls.Add(history)

                ' A div with the Clear class follows the heading, ahead of the content block that
                ' is added at the end.
                Dim divH2 As New HtmlGenericControl("div")
                divH2.Attributes.Add("class", "Clear")
                _MainDiv.Controls.Add(divH2)
                ' The wrapper drops its own border and shadow, so only the inner block's styling
                ' shows.
                _MainDiv.Attributes.Add("style", "border:none;box-shadow:none;")
            End If
            ' Created on every call. Every return that does not fail hands it back, either
            ' directly or inside _MainDiv.
            _HeadData = New HtmlGenericControl("div")
            ' "TS" drops the LGBorder class here and the minimize image from the heading below.
            If FromTreat = "TS" Then
                _HeadData.Attributes.Add("class", "TSDashBoard W98")
            Else
                _HeadData.Attributes.Add("class", "TSDashBoard LGBorder  W98")

            End If
            ' And/AndAlso bind tighter than Or. So "Subjective" hides the heading for every
            ' Callfrom, while "History" hides it only when Callfrom is empty.
            If String.IsNullOrEmpty(Callfrom) AndAlso _DivLabelHead = "History" Or _DivLabelHead = "Subjective" Then
                'History is not suitable to crate the Hat image for each time.so hide the head for history part for each time creation dashboard
            Else
                ' Heading for every section other than the two excluded by the condition above.
                Dim Head As New HtmlGenericControl("h4")
                If FromTreat = "TS" Then
                    Head.InnerHtml = _DivLabelHead
                Else
                    ' The label is joined with the minimize image markup and set through
                    ' InnerHtml, so the label text is written into the page as HTML.
                    Head.InnerHtml = _DivLabelHead & " <img src='../img/minimize16.png' data-value=""0"" border='0' class='DocMaximize FLR' title='Minimize View' />"
                End If

                _HeadData.Controls.Add(Head)

            End If


            ' Holds the dashboard content. Its classes depend on whether this is the main History
            ' section and on TextSelection.
            _Div = New HtmlGenericControl("div")

            ' divHistory is added only for that same main History section.
            If String.IsNullOrEmpty(Callfrom) AndAlso _DivLabelHead = "History" Then
                If TextSelection = True Then
                    ' TextSelection only adds the selectdashBoard class; the rest of the markup is
                    ' unchanged.
                    _Div.Attributes.Add("class", "DashContent divHistory selectdashBoard")
                Else
                    _Div.Attributes.Add("class", "DashContent divHistory")
                End If

            Else
                If TextSelection = True Then
                    _Div.Attributes.Add("class", "DashContent selectdashBoard")
                Else
                    _Div.Attributes.Add("class", "DashContent")
                End If
                ' Outside the main History section, the content block also gets a 1px top margin.
                _Div.Attributes.Add("style", "margin-top:1px;")
            End If


            ' Header table. When the header row is built, this is the first table placed in _Div,
            ' before any caption.
            _Table = New HtmlTable()
            ' Initial row and cell instances. A narrative group replaces both before it writes
            ' anything into them.
            _TableRow = New HtmlTableRow()
            _TableCell = New HtmlTableCell()
            ' Same classes as the per-save-point tables. Only this header table sets cellpadding
            ' and cellspacing to 0.
            _Table.Attributes.Add("class", "TableData  TableDataHover")
            _Table.Attributes.Add("cellpadding", "0")
            _Table.Attributes.Add("cellspacing", "0")
            _Table.Style.Add("width", "100%")

            _HeadRow = New HtmlTableRow()
            ' Initial Visit / Reassessment gets no Description/Remarks header. Otherwise this
            ' header table is added once to _Div, ahead of all save points, since each save point
            ' builds its own _Table below.
            If _DivLabelHead <> "Initial Visit / Reassessment" Then
                _NewTableCellH = New HtmlTableCell()
                _NewTableCellH.InnerText = "Description"
                ' The widths of 25% and 70% apply only to this header table. Each save point's
                ' table is a separate table with its own layout.
                _NewTableCellH.Width = "25%"
                _NewTableCellH.Attributes.Add("class", "TableHead")
                _HeadRow.Controls.Add(_NewTableCellH)

                _NewTableCellH = New HtmlTableCell()
                _NewTableCellH.InnerText = "Remarks"
                _NewTableCellH.Width = "70%"
                _NewTableCellH.Attributes.Add("class", "TableHead")
                _HeadRow.Controls.Add(_NewTableCellH)

                _Table.Controls.Add(_HeadRow)
                ' The header table is added to _Div before any save point content, so it sits
                ' above the first caption.
                _Div.Controls.Add(_Table)
            End If


            ' DOC_NAME goes to UserName and is shown after "For."; the UserName column goes to
            ' _TimeN and is shown after "Entered by :". Null values become empty strings.
            For Each _drListOfDataSavePoints As DataRow In _dtListOfDataSavePoints.Rows
                ' A DBNull value cannot be converted to String, so each column is checked before
                ' it is read and an empty string is used instead.
                If Not IsDBNull(_drListOfDataSavePoints("DOC_NAME")) Then
                    UserName = _drListOfDataSavePoints("DOC_NAME")

                Else
                    UserName = ""
                End If
                If Not IsDBNull(_drListOfDataSavePoints("UserName")) Then
                    _TimeN = _drListOfDataSavePoints("UserName")

                Else
                    _TimeN = ""
                End If
                ' Time captions appear only when there is more than one save point, or exactly one
                ' when Callfrom is "HISTORY". HISTORY shows the full value; other callers show the
                ' time only. The caption is added before the data check, so a save point with no
                ' saved data still shows its caption.
                If _dtListOfDataSavePoints.Rows.Count > 1 Then
                    Dim Timex As String

                    Dim dateN As DateTime = DateTime.Now
                    Timex = dateN.ToString("T")


                    ' The caption div uses the SubText class and goes into _Div ahead of this save
                    ' point's table.
                    _CreateDiv = New HtmlGenericControl("div")
                    _CreateDiv.Attributes.Add("class", "SubText")
                    If Callfrom = "HISTORY" Then
                        ' HISTORY callers see IcdEntDate's full string form, with both date and
                        ' time.
                        _CreateDiv.InnerText = _drListOfDataSavePoints("IcdEntDate").ToString
                    Else
                        ' Takes the second and third space-separated parts of the entry date's
                        ' string form. A value printed as "<date> 10:15:00 AM" gives "10:15:00 AM
                        ' Created ". The result depends on the current culture's DateTime format.
                        ' Fewer than three parts makes the index throw, and the whole call then
                        ' returns Nothing.
                        _CreateDiv.InnerText = _drListOfDataSavePoints("IcdEntDate").ToString.Split(" ")(1) & " " & _drListOfDataSavePoints("IcdEntDate").ToString.Split(" ")(2) & " Created "
                    End If
                    _Div.Controls.Add(_CreateDiv)


                ElseIf _dtListOfDataSavePoints.Rows.Count = 1 And Callfrom = "HISTORY" Then
                    Dim Timex As String

                    Dim dateN As DateTime = DateTime.Now
                    Timex = dateN.ToString("T")
                    _CreateDiv = New HtmlGenericControl("div")
                    _CreateDiv.Attributes.Add("class", "SubText")
                    ' A single save point under HISTORY gets the same full IcdEntDate caption as
                    ' in the case with several save points.
                    _CreateDiv.InnerText = _drListOfDataSavePoints("IcdEntDate").ToString

                    _Div.Controls.Add(_CreateDiv)
                End If



                ' Each save point gets its own table. Unlike the header table, it sets no
                ' cellpadding or cellspacing.
                _Table = New HtmlTable
                ' A fresh table is made for every save point, even one that turns out to have no
                ' data, but it is added to _Div only when saved rows exist.
                _Table.Attributes.Add("class", "TableData  TableDataHover")
                _Table.Style.Add("width", "100%")
                'Get Page Data from DB for the specific Data Save Point
                Dim _oDto As New EMRIPDynamicPageDisplayDto
                ' Any _mode other than "IP" is treated as an outpatient visit, with IpNo used as
                ' the visit number.
                If _mode = "IP" Then
                    ' Inpatient lookup: IpNo fills the IpNo field and OPIP is set to "IP".
                    _oDto.IpNo = IpNo
                    _oDto.OPIP = "IP"
                Else
                    _oDto.VisitNo = IpNo
                    _oDto.OPIP = "OP"
                End If

                ' Each key is read with ToString, so a DBNull column becomes an empty string
                ' instead of throwing.
                _oDto.OpnKey = _drListOfDataSavePoints("opnKey").ToString
                _oDto.IcnSlno = _drListOfDataSavePoints("IcnSlno").ToString
                _oDto.EdnType = _drListOfDataSavePoints("EDN_TYPE").ToString
                Dim _dtPageData As New DataTable
                ' A new EMRIPDynamicPageDisplayBLL instance performs the lookup for this save
                ' point.
                Dim _oBLL As New EMRIPDynamicPageDisplayBLL
                ' The design loop reads EDN_SLNO and ICC_DATA from this table for every control it
                ' handles, so both columns must be present. A missing column throws, and the call
                ' returns Nothing.
                _dtPageData = _oBLL.GetSavedPageData(_oDto, False)
                ' Save points with no saved rows add no table and no user line.
                If _dtPageData.Rows.Count > 0 Then
                    ' Per-save-point state is reset here, including the Initial Visit strings and
                    ' flags set at the top.
                    _rowCountU = 1
                    ' These resets keep headings and parts from one save point out of the next.
                    ' Without them, a combined row could show text stored while building an
                    ' earlier save point.
                    _ICPhysicalNo = 0 : _CCPStrtt = "" : _DescriptionROG = "" : _RowCard = "" : _RowMu = ""
                    _CCPAscites = ""
                    _ICPhysical = "" : _ICPhysicalRR = "" : _ICPhysicalNN = "" : _ICPhysicalExamination = "" : _ICPhysicalER = "" : _ICPhysicalSD = "" : _ADPInvestigation = "" : _NonMCH = ""
                    _NonMCSH = "" : _NonMPR = "" : _NonMPSH = "" : _NonMD = ""
                    _TimeAge = "" : _DescriptionAge = "" : _DescriptionAgeR = "" : _DescriptionAgeL = ""
                    ' Reset so a checked 10135 affects only its own save point.
                    _ICPhNA = 0
                    _ADPOutComeY = "" : _ADPRefBefore = "" : _ADPRefBeforeY = "" : _ICPhysicalRectalY = "" : _ICTableDY = "" : _NonCommon = ""
                    _NonFluidCollect = "" : _DescriptionT = "" : _DescriptionM = "" : _CCBandL = "" : _CCTotalL = "" : _CCPartialL = ""
                    ' A combined set left half seen in the previous save point starts over here,
                    ' so its row cannot be completed by ids from two different save points.
                    _rowCountUP = 0 : _rowCountUT = 0 : _rowCountUB = 0 : _rowCountUC = 0 : _rowCountUF = 0
                    ' Any group left open by the previous save point was flushed after that loop,
                    ' so the flags start cleared.
                    IpChiefComp = False
                    _CCSubHead = False
                    ' 0 means no group is open, so the first design row at level 1 or above does
                    ' not trigger a flush.
                    _HisCleanC = 0

                    ' The group text starts empty; each group that opens sets its own lead-in.
                    _CCData = ""


                    ' Design rows are visited in table order. When the null-template filter
                    ' applied, that is ascending rownum order. Several rows read values stored by
                    ' earlier ones.
                    For Each _drPageDesignForType As DataRow In _dtPageDesignForType.Rows
                        _CCN = ""
                        _CCYES = ""
                        ' Rows with a null control type are skipped whole, including the level
                        ' check, so they neither close an open group nor add anything.
                        If Not IsDBNull(_drPageDesignForType("EDC_CONTROLTYPE")) Then
                            ' Closes an open narrative group. _HisCleanC holds the LEVEL of the
                            ' row that opened it, so any later row at the same or a lower LEVEL
                            ' number ends the group, while deeper rows keep adding to it. Example:
                            ' a group opened at level 2 takes rows at levels 3 and 4 and is closed
                            ' by the next row at level 2 or 1. The pending sentence is written
                            ' only if real data was added. It is flushed before the current row is
                            ' handled, so the closing row is then rendered normally or opens the
                            ' next group. A null or non-numeric LEVEL makes Convert.ToInt16 throw,
                            ' and the whole dashboard comes back as Nothing.
                            If (_HisCleanC >= Convert.ToInt16(_drPageDesignForType("LEVEL"))) Then
                                ' Closing the group before the current row is handled lets that
                                ' row open a new group or render as a normal table row.
                                IpChiefComp = False

                                _HisCleanC = 0
                                If (_CCSubHead = True) Then
                                    ' The cell's InnerHtml takes the sentence exactly as it was
                                    ' built up by the group's rows.
                                    _TableCell.InnerHtml = _CCData
                                    _TableRow.Controls.Add(_TableCell)
                                    ' The cell spans three columns, giving one wide cell across
                                    ' the row.
                                    _TableCell.Attributes.Add("colspan", "3")
                                    ' The DataSetRow class marks this row as content for the
                                    ' hiding pass, so the heading above it stays visible.
                                    _TableRow.Attributes.Add("class", "DataSetRow")
                                    _Table.Controls.Add(_TableRow)
                                End If
                                ' Cleared whether or not a row was written, so the next group
                                ' starts without data.
                                _CCSubHead = False
                            End If
                            ' Narrative mode. While a group is open, every control appends
                            ' "Label:value. " to one sentence instead of adding table rows.
                            ' _CCSubHead is set only when saved data was appended, so a group
                            ' holding only labels (JUMPCHECKBOX, NEWDIV) is dropped at flush time.
                            ' Labels go into the HTML as they stand; only saved values are
                            ' HtmlEncoded.
                            If IpChiefComp = True Then
                                ' Control types without a case here (IMAGE, IMAGEEDITOR,
                                ' IMAGEDRAW, CHECKBOXLIST and LABEL) add nothing while a group is
                                ' open, and their saved values are not shown for that part of the
                                ' page.
                                Select Case _drPageDesignForType("EDC_CONTROLTYPE")
                                    Case "TEXTAREA", "RADIOBUTTONLIST"
                                        Dim _dr As DataRow
                                        ' The filter is built by concatenation, so EDN_SLNO must
                                        ' be numeric. When several rows match, only the first is
                                        ' used.
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault

                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' The label goes in as it stands, then a colon and
                                                ' the HtmlEncoded value. Example: label "Pain" and
                                                ' value "a<b" give "Pain:a&lt;b. ".
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If

                                    Case "JUMPCHECKBOX"
                                        ' A JUMPCHECKBOX inside an open group does not open a
                                        ' nested group. Only its label and a space are appended,
                                        ' and _CCSubHead is left unchanged.
                                        _CCData = _CCData & _drPageDesignForType("Labeled") & " "

                                    Case "BUTTONCHECKBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            ' "<T>" is the stored form of a checked box; any other
                                            ' stored value reads "No".
                                            If (_dr("ICC_DATA").ToString() = "<T>") Then

                                                ' BUTTONCHECKBOX marks the group as having data
                                                ' whenever a saved row exists, so a lone "Label:No.
                                                ' " is enough to get the sentence written.
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":Yes. "
                                            Else
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":No. "
                                            End If
                                            _CCSubHead = True

                                        End If
                                    ' Same text and flag rules as BUTTONCHECKBOX.
                                    Case "NORMALCHECKBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (_dr("ICC_DATA").ToString() = "<T>") Then

                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":Yes. "

                                            Else
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":No. "
                                            End If
                                            _CCSubHead = True

                                        End If
                                    Case "DROPDOWN"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            ' Underscores in stored dropdown values stand for
                                            ' spaces, so "Left_Side" reads "Left Side". An empty
                                            ' value adds nothing.
                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' The emptiness test runs on the underscore-replaced
                                                ' string, so a value made only of underscores is
                                                ' still added, as spaces. The replaced value is what
                                                ' gets encoded.
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString.Replace("_", " ")) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If


                                    Case "DROPDOWNFREETEXT"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' ICC_DATA is "first|second". The entry is skipped
                                                ' only when both parts are empty. Otherwise it reads
                                                ' "second, first", with underscores turned into
                                                ' spaces in the second part only. Example:
                                                ' "2_weeks|Mild_pain" reads "Mild pain, 2_weeks. ".
                                                ' A non-empty value without "|" makes Split(...)(1)
                                                ' throw, and the outer Catch then returns Nothing
                                                ' for the whole dashboard.
                                                If Not (String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(0)) And String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(1))) Then
                                                    ' Example: "a<b|x_y" gives "Label:x y, a&lt;b. ".
                                                    ' Both parts are encoded, but only the second has
                                                    ' its underscores replaced.
                                                    _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(1)) & ", " & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString.Split("|")(0)) & ". "
                                                    _CCSubHead = True
                                                End If
                                            End If
                                        End If

                                    Case "TEXTDROPDOWN"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' Same "first|second" value as DROPDOWNFREETEXT, but
                                                ' kept in stored order with underscores replaced in
                                                ' both parts, so "2_weeks|Mild_pain" reads "2 weeks,
                                                ' Mild pain. ".
                                                If Not (String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(0)) And String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(1))) Then
                                                    ' A value of "|" alone splits into two empty parts
                                                    ' and is skipped. The value "a|" gives "Label:a, .
                                                    ' ".
                                                    _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(0)) & ", " & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(1)) & ". "
                                                    _CCSubHead = True
                                                End If
                                            End If
                                        End If
                                    Case "DATETEXTBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' Like TEXTAREA, any non-null value is added, even
                                                ' an empty one. An empty value gives "Label:. " and
                                                ' still marks the group as having data.
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If
                                    Case "NUMBERTEXTBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' Same rule as DATETEXTBOX: any non-null value is
                                                ' added and marks the group.
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If
                                    Case "TEXTBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' Same rule as DATETEXTBOX: any non-null value is
                                                ' added and marks the group.
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If
                                    Case "OPTION"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            ' The group is marked as having data even when the
                                            ' option is not "<T>", so an unselected option alone
                                            ' still causes the group sentence to be written.
                                            If (_dr("ICC_DATA").ToString() = "<T>") Then
                                                ' A "<T>" value reads "Label:True. "; any other
                                                ' stored value adds no text.
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & "True. "
                                            End If
                                            _CCSubHead = True
                                        End If
                                    Case "CHECKTEXTBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        Dim _CCsubdata As String = ""
                                        Dim _ChiefComplP, _ChiefComplTextS As String
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' ICC_DATA here is either "flag|text" or plain text.
                                                ' Worked values with label "L": "Y|mild" gives
                                                ' "L:Yes, mild. ", and "N|mild" gives "Lmild. " with
                                                ' no colon. "Y|" gives "L:Yes. ", and "N|" adds
                                                ' nothing. "mild" without a pipe gives "L:Yes, mild.
                                                ' ".
                                                If (_dr("ICC_DATA").ToString.IndexOf("|") > -1) Then
                                                    ' Only the first two parts of the split are read, so
                                                    ' text after a second "|" is dropped. Example with
                                                    ' label "L": "Y|a|b" gives "L:Yes, a. ".
                                                    _ChiefComplP = _dr("ICC_DATA").ToString.Split("|")(0)
                                                    _ChiefComplTextS = _dr("ICC_DATA").ToString.Split("|")(1)
                                                    If Not String.IsNullOrEmpty(_ChiefComplTextS) Then
                                                        _CCsubdata = _drPageDesignForType("Labeled") & IIf(_ChiefComplP = "Y", ":Yes, ", "") & HttpUtility.HtmlEncode(_ChiefComplTextS) & ". "
                                                    ElseIf _ChiefComplP = "Y" Then
                                                        _CCsubdata = _drPageDesignForType("Labeled") & ":Yes. "
                                                    End If
                                                Else
                                                    ' Without a pipe, the whole value is encoded and
                                                    ' treated as checked text.
                                                    _CCsubdata = _drPageDesignForType("Labeled") & ":Yes, " & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString) & ". "
                                                End If

                                                If Not String.IsNullOrEmpty(_CCsubdata) Then
                                                    _CCData = _CCData & _CCsubdata
                                                    _CCSubHead = True 'Add the subheading

                                                End If

                                            End If
                                        End If
                                    Case "NEWDIV"
                                        ' A NEWDIV inside an open group, like a JUMPCHECKBOX,
                                        ' appends only its label and a space and does not start a
                                        ' nested group.
                                        _CCData = _CCData & _drPageDesignForType("Labeled") & " "
                                    ' Same parsing and text rules as CHECKTEXTBOX, including the
                                    ' handling of values with and without a pipe.
                                    Case "CHECKTEXTBOXSMALL"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        Dim _CCsubdata As String = ""
                                        Dim _ChiefComplP, _ChiefComplTextS As String
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                If (_dr("ICC_DATA").ToString.IndexOf("|") > -1) Then
                                                    _ChiefComplP = _dr("ICC_DATA").ToString.Split("|")(0)
                                                    _ChiefComplTextS = _dr("ICC_DATA").ToString.Split("|")(1)
                                                    If Not String.IsNullOrEmpty(_ChiefComplTextS) Then
                                                        _CCsubdata = _drPageDesignForType("Labeled") & IIf(_ChiefComplP = "Y", ":Yes, ", "") & HttpUtility.HtmlEncode(_ChiefComplTextS) & ". "
                                                    ElseIf _ChiefComplP = "Y" Then
                                                        _CCsubdata = _drPageDesignForType("Labeled") & ":Yes. "
                                                    End If
                                                Else
                                                    _CCsubdata = _drPageDesignForType("Labeled") & ":Yes, " & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString) & ". "
                                                End If

                                                If Not String.IsNullOrEmpty(_CCsubdata) Then
                                                    _CCData = _CCData & _CCsubdata
                                                    _CCSubHead = True 'Add the subheading

                                                End If

                                            End If
                                        End If

                                    Case "TEXTAREASMALL"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' Inside a group, TEXTAREASMALL is handled like
                                                ' TEXTAREA. The Initial Visit pairing used in table
                                                ' mode does not apply here.
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If
                                    Case "DROPDOWNLISTS"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' Same as DROPDOWN: underscores become spaces before
                                                ' the value is encoded.
                                                _CCData = _CCData & _drPageDesignForType("Labeled") & ":" & HttpUtility.HtmlEncode(_dr("ICC_DATA").ToString.Replace("_", " ")) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If
                                    Case "NEWLABEL"
                                        Dim _dr As DataRow
                                        ' DataColumnCollection resolves column names without
                                        ' regard to case, so these lowercase names reach the same
                                        ' columns. NEWLABEL and FULLABEL add only the data,
                                        ' without a label.
                                        _dr = _dtPageData.Select("edn_slno=" & _drPageDesignForType("edn_slno")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("icc_data").ToString.Replace("_", " ")) Then
                                                _CCData = _CCData & HttpUtility.HtmlEncode(_dr("icc_data").ToString.Replace("_", " ")) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If
                                    Case "FULLABEL"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("edn_slno=" & _drPageDesignForType("edn_slno")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("icc_data").ToString.Replace("_", " ")) Then
                                                _CCData = _CCData & HttpUtility.HtmlEncode(_dr("icc_data").ToString.Replace("_", " ")) & ". "
                                                _CCSubHead = True
                                            End If
                                        End If
                                    Case "DBLTEXTAREA"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            ' A bare ">" is the stored form of two empty parts and
                                            ' is skipped. Otherwise each ">" becomes ",", so
                                            ' "left>right" reads "left,right". Nothing is appended
                                            ' after it, so the next entry follows directly.
                                            If (Not IsDBNull(_dr("ICC_DATA")) AndAlso _dr("ICC_DATA") <> ">") Then
                                                _CCData = String.Concat(_CCData, HttpUtility.HtmlEncode(_dr("icc_data").ToString.Replace(">", ",")), "")
                                                _CCSubHead = True
                                            End If
                                        End If
                                End Select
                            Else
                                ' Table mode, used while no narrative group is open. Most data
                                ' rows take the current _rowCountU and then advance it; the
                                ' comments below note the cases that do not.
                                Select Case _drPageDesignForType("EDC_CONTROLTYPE")
                                    Case "TEXTAREA", "RADIOBUTTONLIST"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' Data rows take _rowCountU as their number and
                                                ' advance it. Headings pass an empty number instead.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA"), False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            End If
                                        End If


                                    ' EDC_CONTROLDATA "x|<S>" opens a narrative group at this
                                    ' row's level. A fresh row and cell are created, and the
                                    ' sentence starts with the label in red bold. The length check
                                    ' guards the read of the second part. Any other value, or
                                    ' none, adds a heading row and restarts numbering at 1 for the
                                    ' rows under it.
                                    Case "JUMPCHECKBOX"
                                        ' A null EDC_CONTROLDATA gives a plain heading, the same
                                        ' as any value that does not carry "<S>" as its second
                                        ' part.
                                        If (Not IsDBNull(_drPageDesignForType("EDC_CONTROLDATA"))) Then
                                            ' Only the second part is compared. "a|<S>|b" also
                                            ' opens a group, while "<S>" alone has a single part
                                            ' and gives a heading.
                                            _CParameter = _drPageDesignForType("EDC_CONTROLDATA").ToString.Split("|")
                                            _iCompF = 0
                                            _iCompF = _CParameter.Length
                                            If (_iCompF > 1) Then
                                                If (_CParameter(1) = "<S>") Then
                                                    IpChiefComp = True
                                                    ' "Level" reaches the same column as the "LEVEL"
                                                    ' read in the flush check, since column names are
                                                    ' matched without regard to case. A null or
                                                    ' non-numeric value throws here too, and the call
                                                    ' returns Nothing.
                                                    _HisCleanC = Convert.ToInt16(_drPageDesignForType("Level"))
                                                    ' A new row and cell are made so that an earlier
                                                    ' group's row, already added to the table, is not
                                                    ' reused.
                                                    _TableRow = New HtmlTableRow()
                                                    _TableCell = New HtmlTableCell()
                                                    _CCData = ""
                                                    ' The lead-in wraps the label in fixed text, so
                                                    ' label "X" starts the sentence as " The Patient is
                                                    ' known ", the span holding X, then ", has
                                                    ' complication of ". The group's entries follow.
                                                    _CCData = _CCData & " The Patient is known <span style='color:red;word-break:break-word'><b>" & _drPageDesignForType("Labeled") & "</b></span>, has complication of "

                                                Else
                                                    ' Headings carry no number and reset numbering, so
                                                    ' the first data row under this heading is numbered
                                                    ' 1.
                                                    _Table.Controls.Add(CreateNewTableRow("", _drPageDesignForType("Labeled"), "", True, False, ""))
                                                    _rowCountU = 1
                                                End If
                                            Else
                                                _Table.Controls.Add(CreateNewTableRow("", _drPageDesignForType("Labeled"), "", True, False, ""))
                                                _rowCountU = 1
                                            End If
                                        Else
                                            _Table.Controls.Add(CreateNewTableRow("", _drPageDesignForType("Labeled"), "", True, False, ""))
                                            _rowCountU = 1
                                        End If
                                    Case "BUTTONCHECKBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (_dr("ICC_DATA").ToString() = "<T>") Then
                                                ' Any saved row gives a numbered Yes or No row here;
                                                ' only "<T>" reads Yes.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "Yes", False, False, ""))
                                            Else
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "No", False, False, ""))
                                            End If
                                            _rowCountU = _rowCountU + 1
                                        End If
                                    Case "NORMALCHECKBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            ' Initial Visit / Reassessment has its own handling of
                                            ' these checkboxes below. Every other section uses the
                                            ' plain Yes/No row at the end of this case.
                                            If (_DivLabelHead = "Initial Visit / Reassessment") Then


                                                ' Ids 10353 and 10354 are merged into one row,
                                                ' headed by the text stored from NEWLABEL 10352. The
                                                ' row is written only after both ids have been seen,
                                                ' in either order, and the flags are then reset so
                                                ' the next pair starts fresh. A part that is not
                                                ' "<T>" keeps its earlier value, because these
                                                ' strings are cleared only at the start of each save point.
                                                ' Example: heading "H", with only 10353 checked and
                                                ' labeled "A", gives "H : A:  Yes" followed by
                                                ' spaces. When neither part is set, a row with an
                                                ' empty description is still added. This row does
                                                ' not advance the counter.
                                                If _dr("EDN_SLNO") = "10353" Or _dr("EDN_SLNO") = "10354" Then
                                                    'Fluid Collect
                                                    If _dr("EDN_SLNO") = "10353" Then
                                                        ' Marks 10353 as seen whether or not it is checked,
                                                        ' so an unchecked box still completes the pair.
                                                        _rowCountUC = 1

                                                        If (_dr("EDN_SLNO") = "10353" And _dr("ICC_DATA") = "<T>") Then 'Fluid Collection
                                                            ' The part is the row's Labeled value followed by a
                                                            ' colon, two spaces and Yes.
                                                            _NonCommon = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"
                                                        End If
                                                    End If
                                                    'Pus Collect
                                                    If _dr("EDN_SLNO") = "10354" Then
                                                        ' Marks 10354 as seen, the second half of the pair.
                                                        _rowCountUF = 1


                                                        If (_dr("EDN_SLNO") = "10354" And _dr("ICC_DATA") = "<T>") Then
                                                            _NonFluidCollect = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"
                                                        End If
                                                    End If

                                                    ' The combined row is written only when both halves
                                                    ' have been seen. If one id has no saved row, the
                                                    ' combined row never appears for that save point.
                                                    If _rowCountUC = 1 And _rowCountUF = 1 Then

                                                        If _NonCommon <> "" Or _NonFluidCollect <> "" Then

                                                            _DescriptionT = _RowMu & " : " & _NonCommon & "   " & "   " & _NonFluidCollect

                                                        Else
                                                            _DescriptionT = ""

                                                        End If


                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, _DescriptionT, "", False, False, ""))
                                                        ' Clearing both flags lets a second appearance of
                                                        ' the pair build a new row.
                                                        _rowCountUC = 0
                                                        _rowCountUF = 0
                                                    End If

                                                ElseIf _dr("EDN_SLNO") = "10343" Or _dr("EDN_SLNO") = "10344" Or _dr("EDN_SLNO") = "10345" Then
                                                    'Mucosal Breaks
                                                    If _dr("EDN_SLNO") = "10343" Then ' Partial Ligation
                                                        ' Marks 10343 as seen; 10344 and 10345 set their own
                                                        ' flags below.
                                                        _rowCountUP = 1


                                                        If (_dr("EDN_SLNO") = "10343" And _dr("ICC_DATA") = "<T>") Then 'Partial Ligation
                                                            ' A null EDC_DESC turns into an empty string through
                                                            ' ToString, giving ":  Yes" with no text before the
                                                            ' colon.
                                                            _CCPartialL = _drPageDesignForType("EDC_DESC").ToString & ":" & "  " & "Yes"
                                                        End If
                                                    End If
                                                    If _dr("EDN_SLNO") = "10344" Then ' Total Ligation
                                                        _rowCountUT = 1

                                                        If (_dr("EDN_SLNO") = "10344" And _dr("ICC_DATA") = "<T>") Then
                                                            _CCTotalL = _drPageDesignForType("EDC_DESC").ToString & ":" & "  " & "Yes"
                                                        End If
                                                    End If
                                                    If _dr("EDN_SLNO") = "10345" Then ' Band Ligation
                                                        _rowCountUB = 1
                                                        If (_dr("EDN_SLNO") = "10345" And _dr("ICC_DATA") = "<T>") Then
                                                            _CCBandL = _drPageDesignForType("EDC_DESC").ToString & ":" & "  " & "Yes"
                                                        End If
                                                    End If

                                                    ' Ids 10343, 10344 and 10345 are combined the same
                                                    ' way. The row is written once all three have been
                                                    ' seen, headed by the text stored from NEWLABEL
                                                    ' 10342. These parts take their text from EDC_DESC
                                                    ' rather than Labeled.
                                                    If _rowCountUP = 1 And _rowCountUT = 1 And _rowCountUB = 1 Then

                                                        ' If none of the three parts is set, the description
                                                        ' is empty, but the row is still added.
                                                        If _CCPartialL <> "" Or _CCTotalL <> "" Or _CCBandL <> "" Then


                                                            ' Example: with heading "R" and only 10344 checked,
                                                            ' where its EDC_DESC is "T", the text is "R : ", six
                                                            ' spaces, "T:  Yes", then six more spaces.
                                                            _DescriptionM = _RowCard & " : " & _CCPartialL & "   " & "   " & _CCTotalL & "   " & "   " & _CCBandL

                                                        Else
                                                            _DescriptionM = ""

                                                        End If


                                                        ' The combined row takes the current number but does
                                                        ' not advance it.
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, _DescriptionM, "", False, False, ""))
                                                        ' The three flags reset together once the row is
                                                        ' written.
                                                        _rowCountUP = 0
                                                        _rowCountUT = 0
                                                        _rowCountUB = 0

                                                    End If

                                                End If


                                                ' From here on, only checked boxes ("<T>") produce
                                                ' anything in Initial Visit / Reassessment; an
                                                ' unchecked box adds no row.
                                                If (_dr("ICC_DATA") = "<T>") Then


                                                    'Check the IP Physical Exam part
                                                    If (_dr("EDN_SLNO") = "10253" And _dr("ICC_DATA") = "<T>") Then
                                                        'IP No
                                                        _ICPhysicalNo = 1
                                                    End If
                                                    ' A checked 10263 or 10264 adds a row whose value is
                                                    ' the text stored from NEWLABEL 10262.
                                                    If (_dr("EDN_SLNO") = "10263" And _dr("ICC_DATA") = "<T>") Or (_dr("EDN_SLNO") = "10264" And _dr("ICC_DATA") = "<T>") Then
                                                        'HistologySpecimen or HistoSet
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", _CCPAscites, False, False, ""))
                                                    End If
                                                    ' Once 10135 is checked, 10136-10138 render as blank
                                                    ' rows for the rest of that save point.
                                                    If (_dr("EDN_SLNO") = "10135" And _dr("ICC_DATA") = "<T>") Then
                                                        _ICPhNA = 1
                                                    End If
                                                    ' 10287 to 10289 take their part text from EDC_DESC;
                                                    ' the heading for them is put together in the branch
                                                    ' chain below.
                                                    If (_dr("EDN_SLNO") = "10287" And _dr("ICC_DATA") = "<T>") Then 'Hernia Separately
                                                        _ADPRefBeforeY = _drPageDesignForType("EDC_DESC").ToString & ":" & "  " & "Yes"
                                                    End If
                                                    If (_dr("EDN_SLNO") = "10288" And _dr("ICC_DATA") = "<T>") Then 'R/o Ulcerative Colitis
                                                        _ADPRefBefore = _drPageDesignForType("EDC_DESC").ToString & ":" & "  " & "Yes"
                                                    End If
                                                    If (_dr("EDN_SLNO") = "10289" And _dr("ICC_DATA") = "<T>") Then 'Hematochezia
                                                        _ADPOutComeY = _drPageDesignForType("EDC_DESC").ToString & ":" & "  " & "Yes"
                                                    End If
                                                    ' 10302 and 10303 take their parts from Labeled. The
                                                    ' chain below joins them under the 10301 heading.
                                                    If (_dr("EDN_SLNO") = "10302" And _dr("ICC_DATA") = "<T>") Then
                                                        ' Rectal-DRE
                                                        _ICPhysicalRectalY = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"
                                                    End If
                                                    If (_dr("EDN_SLNO") = "10303" And _dr("ICC_DATA") = "<T>") Then
                                                        ' Rectal-Proctoscopy
                                                        _ICTableDY = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"
                                                    End If

                                                    ' 10287-10289 rebuild the heading each time one of
                                                    ' them is checked, so the last one seen carries
                                                    ' every part set so far. The result becomes the
                                                    ' description column of the TEXTAREASMALL 10290 row.
                                                    ' The other checked ids below work the same way:
                                                    ' each sets a string that becomes the description of
                                                    ' the TEXTAREASMALL id paired with it (10291→10292,
                                                    ' 10293→10294, 10295→10296, 10297→10298,
                                                    ' 10299→10300, 10302/10303→10304, 10570→10571,
                                                    ' 10573→10574, 10576→10577, 10579→10580,
                                                    ' 10582→10583).
                                                    If _dr("EDN_SLNO") = "10287" Or _dr("EDN_SLNO") = "10288" Or _dr("EDN_SLNO") = "10289" Then
                                                        ' Example: heading "H" with only 10288 checked,
                                                        ' whose EDC_DESC is "B", gives "H : ", six spaces,
                                                        ' "B:  Yes", then six more spaces. A part set by an
                                                        ' earlier checked id stays in the string.
                                                        _ICPhysical = _CCPStrtt & " : " & _ADPRefBeforeY & "   " & "   " & _ADPRefBefore & "   " & "   " & _ADPOutComeY

                                                    ElseIf (_dr("EDN_SLNO") = "10291" And _dr("ICC_DATA") = "<T>") Then
                                                        'Discharge-Blood
                                                        _ICPhysicalRR = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"
                                                    ElseIf (_dr("EDN_SLNO") = "10293" And _dr("ICC_DATA") = "<T>") Then
                                                        'Discharge-Fecal
                                                        _ICPhysicalNN = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"
                                                    ElseIf (_dr("EDN_SLNO") = "10295" And _dr("ICC_DATA") = "<T>") Then
                                                        'Discharge-Mucous
                                                        _ICPhysicalExamination = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"

                                                    ElseIf (_dr("EDN_SLNO") = "10297" And _dr("ICC_DATA") = "<T>") Then

                                                        ' Head_ Low
                                                        _ICPhysicalER = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"

                                                    ElseIf (_dr("EDN_SLNO") = "10299" And _dr("ICC_DATA") = "<T>") Then

                                                        'Parameter
                                                        _ICPhysicalSD = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"

                                                    ElseIf (_dr("EDN_SLNO") = "10302" Or _dr("EDN_SLNO") = "10303") Then
                                                        ' Reached only for a checked 10302 or 10303, whose
                                                        ' parts were stored above before this line joins
                                                        ' them. Example: heading "D" with 10302 labeled "R"
                                                        ' gives "D : R:  Yes" followed by six spaces.
                                                        _ADPInvestigation = _DescriptionROG & " : " & _ICPhysicalRectalY & "   " & "   " & _ICTableDY

                                                    ElseIf (_dr("EDN_SLNO") = "10570" And _dr("ICC_DATA") = "<T>") Then
                                                        ' History Male
                                                        _NonMCH = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"
                                                    ElseIf (_dr("EDN_SLNO") = "10573" And _dr("ICC_DATA") = "<T>") Then
                                                        'History Female
                                                        _NonMCSH = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"

                                                    ElseIf (_dr("EDN_SLNO") = "10576" And _dr("ICC_DATA") = "<T>") Then
                                                        'Past History
                                                        _NonMPR = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"


                                                    ElseIf (_dr("EDN_SLNO") = "10579" And _dr("ICC_DATA") = "<T>") Then
                                                        'Male Lumpysum
                                                        _NonMPSH = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"

                                                    ElseIf (_dr("EDN_SLNO") = "10582" And _dr("ICC_DATA") = "<T>") Then
                                                        ' Each id that matches a branch of this chain only
                                                        ' sets its string and adds no row of its own; its
                                                        ' TEXTAREASMALL partner shows the string later.
                                                        _NonMD = _drPageDesignForType("Labeled").ToString & ":" & "  " & "Yes"
                                                    ElseIf (_dr("EDN_SLNO") = "10136" Or _dr("EDN_SLNO") = "10137" Or _dr("EDN_SLNO") = "10138") Then

                                                        ' With 10135 checked earlier in the save point,
                                                        ' these rows are blank and do not advance the
                                                        ' counter.
                                                        If _ICPhNA = 1 Then

                                                            _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", "", False, False, ""))


                                                        Else

                                                            If (Not IsNothing(_dr)) Then

                                                                If (_dr("ICC_DATA") = "<T>") Then
                                                                    ' Otherwise the checked box shows as a numbered Yes
                                                                    ' row.
                                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "Yes", False, False, ""))
                                                                Else
                                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "No", False, False, ""))
                                                                End If

                                                                _rowCountU = _rowCountU + 1
                                                            End If
                                                        End If

                                                    ElseIf (_drPageDesignForType("EDC_DESC") = "None") Then

                                                        ' Rows whose EDC_DESC is "None" show only the label,
                                                        ' with an empty value.
                                                        If (Not IsNothing(_dr)) Then
                                                            If (_dr("ICC_DATA") = "<T>") Then
                                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "", False, False, ""))

                                                            Else
                                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", "", False, False, ""))


                                                            End If

                                                            _rowCountU = _rowCountU + 1
                                                        End If
                                                    ElseIf (_drPageDesignForType("EDC_DESC") = "No" Or _drPageDesignForType("EDC_DESC") = "Yes") Then

                                                        ' Rows whose EDC_DESC is "Yes" or "No" show that
                                                        ' answer with no description.
                                                        If (Not IsNothing(_dr)) Then
                                                            If (_drPageDesignForType("EDC_DESC") = "No" And _dr("ICC_DATA") = "<T>") Then
                                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", "No", False, False, ""))

                                                            ElseIf (_drPageDesignForType("EDC_DESC") = "Yes" And _dr("ICC_DATA") = "<T>") Then
                                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", "Yes", False, False, ""))

                                                            End If

                                                            _rowCountU = _rowCountU + 1
                                                        End If

                                                    ElseIf (_drPageDesignForType("Labeled").ToString.Trim() = "No" Or _drPageDesignForType("Labeled").ToString.Trim() = "Yes") Then

                                                        ' Rows labeled "Yes" or "No" show the label with an
                                                        ' empty value.
                                                        If (Not IsNothing(_dr)) Then
                                                            If (_drPageDesignForType("Labeled").ToString.Trim() = "No" And _dr("ICC_DATA") = "<T>") Then
                                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "", False, False, ""))

                                                            ElseIf (_drPageDesignForType("Labeled").ToString.Trim() = "Yes" And _dr("ICC_DATA") = "<T>") Then
                                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "", False, False, ""))

                                                            End If

                                                            _rowCountU = _rowCountU + 1
                                                        End If

                                                    ElseIf (Not IsNothing(_dr)) Then
                                                        ' These ids were already merged into the combined
                                                        ' rows above, so they add no second row here, though
                                                        ' the counter still advances.
                                                        If (_dr("EDN_SLNO") = "10353" Or _dr("EDN_SLNO") = "10354" Or _dr("EDN_SLNO") = "10343" Or _dr("EDN_SLNO") = "10344" Or _dr("EDN_SLNO") = "10345") Then
                                                        ElseIf (_dr("ICC_DATA") = "<T>") Then
                                                            ' Any other checked box in this section becomes a
                                                            ' numbered Yes row.
                                                            _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "Yes", False, False, ""))
                                                        Else
                                                            _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "No", False, False, ""))
                                                        End If

                                                        _rowCountU = _rowCountU + 1

                                                    End If

                                                End If

                                            Else
                                                ' Outside Initial Visit / Reassessment, every stored
                                                ' checkbox gives a Yes or No row, with "<T>" meaning
                                                ' Yes.
                                                If (Not IsNothing(_dr)) Then
                                                    If (_dr("ICC_DATA").ToString() = "<T>") Then
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "Yes", False, False, ""))
                                                    Else
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "No", False, False, ""))
                                                    End If

                                                    _rowCountU = _rowCountU + 1
                                                End If
                                            End If
                                        End If
                                    Case "DROPDOWN"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' In Initial Visit / Reassessment, id 10447 is
                                                ' joined with the value and label stored by
                                                ' DROPDOWNLISTS 10446, which must come first.
                                                ' Example: stored "5" and data "Years" give the
                                                ' value "5 Years" under the 10446 label. 10447 keeps
                                                ' its underscores, and this branch does not advance
                                                ' the counter.
                                                If (_DivLabelHead = "Initial Visit / Reassessment") Then
                                                    ' Add Age Change part in other information group.

                                                    If (_dr("EDN_SLNO") = "10447") Then
                                                        _DescriptionAge = _dr("ICC_DATA").ToString
                                                        _DescriptionAgeR = _TimeAge & " " & _DescriptionAge
                                                        ' If 10446 was not seen first, the description is
                                                        ' empty and the value starts with a space. Example:
                                                        ' data "Years" alone gives an empty description and
                                                        ' the value " Years".
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, _DescriptionAgeL, _DescriptionAgeR, False, False, ""))

                                                    Else
                                                        ' Other dropdowns in this section show their value
                                                        ' with underscores turned into spaces.
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA").ToString.Replace("_", " "), False, False, ""))

                                                    End If
                                                Else
                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA").ToString.Replace("_", " "), False, False, ""))
                                                    _rowCountU = _rowCountU + 1
                                                End If

                                            End If
                                        End If
                                    Case "DROPDOWNFREETEXT"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then

                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' Table form of the "first|second" value. It is
                                                ' shown as "second, first", with underscores
                                                ' replaced in the second part only. A value without
                                                ' "|" throws and ends the whole call with Nothing.
                                                If Not (String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(0)) And String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(1))) Then

                                                    ' Example: "a_b|c_d" shows "c d, a_b".
                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(1) & ", " & _dr("ICC_DATA").ToString.Split("|")(0), False, False, ""))

                                                    _rowCountU = _rowCountU + 1
                                                End If
                                            End If
                                        End If
                                    Case "TEXTDROPDOWN"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' Both parts are shown in stored order, joined by
                                                ' two spaces, with underscores replaced in each.
                                                If Not (String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(0)) And String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(1))) Then

                                                    ' Example: "a_b|c_d" shows "a b  c d", joined by two
                                                    ' spaces with no comma, unlike the narrative form.
                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(0) & "  " & _dr("ICC_DATA").ToString.Replace("_", " ").Split("|")(1), False, False, ""))
                                                    _rowCountU = _rowCountU + 1
                                                End If
                                            End If
                                        End If
                                    Case "DATETEXTBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' Any non-null value, even an empty string, adds a
                                                ' numbered row, and the value is passed on as
                                                ' stored.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA"), False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            End If
                                        End If
                                    Case "NUMBERTEXTBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' Same rule as DATETEXTBOX: any non-null value adds
                                                ' a numbered row.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA"), False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            End If
                                        End If
                                    Case "TEXTBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                ' Same rule as DATETEXTBOX: any non-null value adds
                                                ' a numbered row.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA"), False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            End If
                                        End If
                                    Case "OPTION"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (_dr("ICC_DATA").ToString() = "<T>") Then

                                                ' Only "<T>" adds a row, shown as "True". Any other
                                                ' stored value adds nothing and leaves the number
                                                ' unchanged.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), "True", False, False, ""))

                                                _rowCountU = _rowCountU + 1
                                            End If
                                        End If
                                    Case "CHECKTEXTBOX"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                Dim _CCsubdata As String = ""
                                                Dim _ChiefComplP, _ChiefComplTextS As String
                                                ' Same "flag|text" format as the narrative branch,
                                                ' but only the value part is built here, because the
                                                ' label has its own column. "Y|mild" gives ":Yes,
                                                ' mild" and "N|mild" gives "mild". "Y|" gives ":Yes.
                                                ' ", and "N|" adds no row. A value without a pipe
                                                ' gives ":Yes, " followed by the whole value.
                                                If (_dr("ICC_DATA").ToString.IndexOf("|") > -1) Then
                                                    ' Only the first two parts are read, so text after a
                                                    ' second "|" is dropped.
                                                    _ChiefComplP = _dr("ICC_DATA").ToString.Split("|")(0)
                                                    _ChiefComplTextS = _dr("ICC_DATA").ToString.Split("|")(1)
                                                    If Not String.IsNullOrEmpty(_ChiefComplTextS) Then
                                                        ' Example: "Y|mild" gives ":Yes, mild" with no
                                                        ' trailing period, while "Y|" gives ":Yes. " with
                                                        ' one.
                                                        _CCsubdata = IIf(_ChiefComplP = "Y", ":Yes, ", "") & _ChiefComplTextS
                                                    ElseIf _ChiefComplP = "Y" Then
                                                        _CCsubdata = ":Yes. "
                                                    Else
                                                        _CCsubdata = ""
                                                    End If
                                                Else
                                                    _CCsubdata = ":Yes, " & _dr("ICC_DATA").ToString
                                                End If

                                                If Not String.IsNullOrEmpty(_CCsubdata) Then
                                                    'add the subheading
                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _CCsubdata, False, False, ""))
                                                    _rowCountU = _rowCountU + 1

                                                End If

                                            End If
                                        End If
                                    Case "CHECKTEXTBOXSMALL"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not IsDBNull(_dr("ICC_DATA"))) Then
                                                Dim _CCsubdata As String = ""
                                                Dim _CYesParameter, _CNonParameter As String
                                                ' Same rules as CHECKTEXTBOX above. Flag "Y" adds
                                                ' ":Yes", an empty text after any other flag adds no
                                                ' row, and a value without a pipe is shown as ":Yes,
                                                ' " plus the value.
                                                If (_dr("ICC_DATA").ToString.IndexOf("|") > -1) Then
                                                    ' _CYesParameter takes the flag role and
                                                    ' _CNonParameter the text role, the same as in
                                                    ' CHECKTEXTBOX.
                                                    _CYesParameter = _dr("ICC_DATA").ToString.Split("|")(0)

                                                    _CNonParameter = _dr("ICC_DATA").ToString.Split("|")(1)
                                                    If Not String.IsNullOrEmpty(_CNonParameter) Then
                                                        _CCsubdata = IIf(_CYesParameter = "Y", ":Yes, ", "") & _CNonParameter
                                                    ElseIf _CYesParameter = "Y" Then
                                                        _CCsubdata = ":Yes. "
                                                    Else
                                                        _CCsubdata = ""
                                                    End If
                                                Else
                                                    _CCsubdata = ":Yes, " & _dr("ICC_DATA").ToString
                                                End If

                                                If Not String.IsNullOrEmpty(_CCsubdata) Then
                                                    'add the subheading
                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _CCsubdata, False, False, ""))
                                                    _rowCountU = _rowCountU + 1

                                                End If

                                            End If
                                        End If
                                    ' EDC_CONTROLDATA exactly "<S>" opens a narrative group with
                                    ' the label in bold; any other value, or null, adds a heading
                                    ' row. In Initial Visit / Reassessment the label's second
                                    ' "."-separated segment is used. "3.Examination" gives
                                    ' "Examination", "A.B.C" gives "B", and a label without a dot
                                    ' is used whole. Unlike JUMPCHECKBOX, a NEWDIV heading
                                    ' advances the counter instead of restarting it.
                                    Case "NEWDIV"
                                        If (Not IsDBNull(_drPageDesignForType("EDC_CONTROLDATA"))) Then

                                            ' The declared size has no effect, since Split returns
                                            ' a new array that replaces this one.
                                            Dim _NParameter(5) As String
                                            Dim _NParameterG As String
                                            _NParameter = _drPageDesignForType("Labeled").ToString.Split(".")
                                            If _NParameter.Length >= 2 Then
                                                _NParameterG = _NParameter(1)
                                            Else
                                                _NParameterG = _drPageDesignForType("Labeled")
                                            End If


                                            ' Outside Initial Visit / Reassessment, the full label
                                            ' is used, dot-separated parts included.
                                            If _DivLabelHead <> "Initial Visit / Reassessment" Then
                                                ' Unlike JUMPCHECKBOX, the whole EDC_CONTROLDATA
                                                ' value must equal "<S>", so "x|<S>" gives a heading
                                                ' here.
                                                If (_drPageDesignForType("EDC_CONTROLDATA") = "<S>") Then
                                                    IpChiefComp = True
                                                    ' The level is read the same way as for
                                                    ' JUMPCHECKBOX, and an invalid value throws here
                                                    ' too.
                                                    _HisCleanC = Convert.ToInt16(_drPageDesignForType("Level"))
                                                    _TableRow = New HtmlTableRow()
                                                    _TableCell = New HtmlTableCell()
                                                    _CCData = ""

                                                    ' The group sentence opens with the bold label and a
                                                    ' space, and the group's entries are appended after
                                                    ' it.
                                                    _CCData = _CCData & "<b>" & _drPageDesignForType("Labeled") & "</b> "
                                                Else
                                                    ' The NEWDIV heading passes True for both flags and
                                                    ' advances the number, so rows under it continue the
                                                    ' count.
                                                    _Table.Controls.Add(CreateNewTableRow("", _drPageDesignForType("Labeled"), "", True, True, ""))
                                                    _rowCountU = _rowCountU + 1
                                                End If
                                            Else
                                                If (_drPageDesignForType("EDC_CONTROLDATA") = "<S>") Then
                                                    IpChiefComp = True
                                                    _HisCleanC = Convert.ToInt16(_drPageDesignForType("Level"))
                                                    _TableRow = New HtmlTableRow()
                                                    _TableCell = New HtmlTableCell()
                                                    _CCData = ""
                                                    ' In this section, only the second dot-separated
                                                    ' segment of the label is shown in bold.
                                                    _CCData = _CCData & "<b>" & _NParameterG & "</b> "

                                                Else
                                                    ' Heading with the shortened label, again advancing
                                                    ' the count.
                                                    _Table.Controls.Add(CreateNewTableRow("", _NParameterG, "", True, True, ""))
                                                    _rowCountU = _rowCountU + 1
                                                End If
                                            End If


                                        Else
                                            ' A null EDC_CONTROLDATA gives a heading with the full
                                            ' label in every section, since the label is shortened
                                            ' only in the other branch.
                                            _Table.Controls.Add(CreateNewTableRow("", _drPageDesignForType("Labeled"), "", True, True, ""))
                                            _rowCountU = _rowCountU + 1
                                        End If

                                    Case "TEXTAREASMALL"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            ' Ids 10290-10304 and 10571-10583 show the string set
                                            ' by their paired checkbox as the description and
                                            ' "Label: data" as the value. DBNull.ToString() is an
                                            ' empty string, so a null value falls through to the
                                            ' second branch of its pair and still adds a row with
                                            ' an empty value. An empty but non-null value takes
                                            ' the first branch and shows "Label: ". Example:
                                            ' paired string "X:  Yes", label "Details" and data
                                            ' "mild" give "X:  Yes" | "Details: mild".
                                            If (_dr("EDN_SLNO") = "10290" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _ICPhysicalCStr = _dr("ICC_DATA").ToString
                                                _ICPhysicalCHead = _drPageDesignForType("Labeled").ToString()
                                                _ICPhyCFinal = String.Concat(_ICPhysicalCHead, ":", " ", _ICPhysicalCStr)
                                                ' _ICPhysical is empty when none of 10287 to 10289
                                                ' was checked earlier in this save point, which
                                                ' leaves the description blank.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysical, _ICPhyCFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10290" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysical, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10292" And Not IsDBNull(_dr("ICC_DATA"))) Then

                                                _ICPhysicalRRStr = _dr("ICC_DATA").ToString
                                                _ICPhysicalRRHead = _drPageDesignForType("Labeled").ToString()
                                                _ICPhyRRFinal = String.Concat(_ICPhysicalRRHead, ":", " ", _ICPhysicalRRStr)
                                                ' The description comes from checkbox 10291. The
                                                ' pairs below follow the same shape, each with its
                                                ' own ids.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalRR, _ICPhyRRFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1

                                            ElseIf (_dr("EDN_SLNO") = "10292" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalRR, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10294" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _ICPhysicalNNStr = _dr("ICC_DATA").ToString
                                                _ICPhysicalNNHead = _drPageDesignForType("Labeled").ToString()
                                                _ICPhyNNFinal = String.Concat(_ICPhysicalNNHead, ":", " ", _ICPhysicalNNStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalNN, _ICPhyNNFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10294" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalNN, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10296" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _ICPhysicalExaminationStr = _dr("ICC_DATA").ToString
                                                _ICPhysicalExaminationHead = _drPageDesignForType("Labeled").ToString()
                                                _ICPhyExaminationFinal = String.Concat(_ICPhysicalExaminationHead, ":", " ", _ICPhysicalExaminationStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalExamination, _ICPhyExaminationFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10296" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalExamination, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10298" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _ICPhysicalERStr = _dr("ICC_DATA").ToString
                                                _ICPhysicalERHead = _drPageDesignForType("Labeled").ToString()
                                                _ICPhyERFinal = String.Concat(_ICPhysicalERHead, ":", " ", _ICPhysicalERStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalER, _ICPhyERFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10298" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalER, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10300" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _ICPhysicalSDStr = _dr("ICC_DATA").ToString
                                                _ICPhysicalSDHead = _drPageDesignForType("Labeled").ToString()
                                                _ICPhySDFinal = String.Concat(_ICPhysicalSDHead, ":", " ", _ICPhysicalSDStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalSD, _ICPhySDFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10300" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ICPhysicalSD, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1

                                            ElseIf (_dr("EDN_SLNO") = "10304" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _ADPInvestigationStr = _dr("ICC_DATA").ToString
                                                _ADPInvestigationHead = _drPageDesignForType("Labeled").ToString()
                                                _ADPInvestigationFinal = String.Concat(_ADPInvestigationHead, ":", " ", _ADPInvestigationStr)
                                                ' _ADPInvestigation comes from the 10301 heading
                                                ' plus the parts from 10302 and 10303.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ADPInvestigation, _ADPInvestigationFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1

                                            ElseIf (_dr("EDN_SLNO") = "10304" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _ADPInvestigation, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1

                                            ElseIf (_dr("EDN_SLNO") = "10571" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _NonMCHStr = _dr("ICC_DATA").ToString
                                                _NonMCHHead = _drPageDesignForType("Labeled").ToString()
                                                _NonMCHFinal = String.Concat(_NonMCHHead, ":", " ", _NonMCHStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMCH, _NonMCHFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10571" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMCH, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10574" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _NonMCSHStr = _dr("ICC_DATA").ToString
                                                _NonMCSHHead = _drPageDesignForType("Labeled").ToString()
                                                _NonMCSHFinal = String.Concat(_NonMCSHHead, ":", " ", _NonMCSHStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMCSH, _NonMCSHFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10574" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMCSH, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10577" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _NonMPRStr = _dr("ICC_DATA").ToString
                                                _NonMPRHead = _drPageDesignForType("Labeled").ToString()
                                                _NonMPRFinal = String.Concat(_NonMPRHead, ":", " ", _NonMPRStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMPR, _NonMPRFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10577" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMPR, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10580" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _NonMPSHStr = _dr("ICC_DATA").ToString
                                                _NonMPSHHead = _drPageDesignForType("Labeled").ToString()
                                                _NonMPSHFinal = String.Concat(_NonMPSHHead, ":", " ", _NonMPSHStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMPSH, _NonMPSHFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10580" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMPSH, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            ElseIf (_dr("EDN_SLNO") = "10583" And Not IsDBNull(_dr("ICC_DATA"))) Then
                                                _NonMDStr = _dr("ICC_DATA").ToString
                                                _NonMDHead = _drPageDesignForType("Labeled").ToString()
                                                _NonMDFinal = String.Concat(_NonMDHead, ":", " ", _NonMDStr)
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMD, _NonMDFinal, False, False, ""))
                                                _rowCountU = _rowCountU + 1

                                            ElseIf (_dr("EDN_SLNO") = "10583" And _dr("ICC_DATA").ToString = "") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _NonMD, "", False, False, ""))
                                                _rowCountU = _rowCountU + 1

                                            Else

                                                ' Any other TEXTAREASMALL id shows only when its
                                                ' value is not null.
                                                If Not IsDBNull(_dr("ICC_DATA")) Then
                                                    ' The stored value goes in as the row value; an
                                                    ' empty but non-null string still adds a row.
                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA"), False, False, ""))
                                                    _rowCountU = _rowCountU + 1
                                                End If

                                            End If

                                        End If
                                    Case "DROPDOWNLISTS"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' Outside Initial Visit / Reassessment, this control
                                                ' adds a plain row. 10357 gets " visits" appended. 10446
                                                ' only stores its value and label for DROPDOWN
                                                ' 10447.
                                                If (_DivLabelHead = "Initial Visit / Reassessment") Then
                                                    If (_dr("EDN_SLNO") = "10357") Then
                                                        ' Example: "3" gives "3 visits". The value keeps its
                                                        ' underscores here.
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), String.Concat(_dr("ICC_DATA"), " ", "visits"), False, False, ""))
                                                    ElseIf (_dr("EDN_SLNO") = "10446") Then
                                                        ' Nothing is shown for 10446, yet the counter below
                                                        ' still advances. If the counter is 4 here, the next
                                                        ' row shown is numbered 5 and no row carries 4.
                                                        _TimeAge = _dr("ICC_DATA").ToString
                                                        _DescriptionAgeL = _drPageDesignForType("Labeled").ToString

                                                    Else
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA").ToString.Replace("_", " "), False, False, ""))

                                                    End If

                                                Else
                                                    _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA").ToString.Replace("_", " "), False, False, ""))
                                                End If
                                                ' Runs for every non-empty value of this control,
                                                ' whichever branch above was taken.
                                                _rowCountU = _rowCountU + 1
                                            End If
                                        End If

                                    ' NEWLABEL never advances the counter, so a label row carries
                                    ' the same number as the next data row.
                                    Case "NEWLABEL"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then

                                            ' In Initial Visit / Reassessment, these NEWLABEL ids
                                            ' store their text as headings for later rows instead
                                            ' of rendering it. 10286 feeds the 10287-10289 row,
                                            ' 10301 the 10302/10303 row, 10342 the 10343-10345
                                            ' row, 10352 the 10353/10354 row, and 10262 the row
                                            ' added for 10263/10264. Each must come before its
                                            ' consumers in design order. Otherwise the heading is
                                            ' empty.
                                            If (_DivLabelHead = "Initial Visit / Reassessment") Then
                                                ' Ids 10256 and 10259 render as a blank row once
                                                ' checkbox 10253 has been checked earlier in this
                                                ' save point, and as their own text otherwise.
                                                If (_dr("EDN_SLNO") = "10256" Or _dr("EDN_SLNO") = "10259") Then ' 10256-Immediate No & 10259-Blood transfusion
                                                    If (_ICPhysicalNo = 1) Then
                                                        ' A blank row is added in place of the label text.
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", "", False, False, ""))
                                                    Else
                                                        If Not IsNothing(_dr) Then
                                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", _dr("ICC_DATA").ToString.Replace("_", " "), False, False, ""))

                                                            End If
                                                        End If
                                                    End If
                                                ElseIf (_dr("EDN_SLNO") = "10286") Then
                                                    ' Underscores become spaces, and a null value gives
                                                    ' an empty heading.
                                                    _CCPStrtt = _dr("ICC_DATA").ToString.Replace("_", " ")
                                                ElseIf (_dr("EDN_SLNO") = "10301") Then
                                                    _DescriptionROG = _dr("ICC_DATA").ToString.Replace("_", " ")
                                                ElseIf (_dr("EDN_SLNO") = "10342") Then
                                                    _RowCard = _dr("ICC_DATA").ToString.Replace("_", " ")
                                                ElseIf (_dr("EDN_SLNO") = "10352") Then
                                                    _RowMu = _dr("ICC_DATA").ToString.Replace("_", " ")
                                                ElseIf (_dr("EDN_SLNO") = "10262") Then
                                                    _CCPAscites = _dr("ICC_DATA").ToString.Replace("_", " ")
                                                Else
                                                    If Not IsNothing(_dr) Then
                                                        If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                            _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", _dr("ICC_DATA").ToString.Replace("_", " "), False, False, ""))

                                                        End If
                                                    End If
                                                End If
                                            Else
                                                If Not IsNothing(_dr) Then
                                                    If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                        ' Outside Initial Visit / Reassessment, every
                                                        ' non-empty NEWLABEL shows as a value with no
                                                        ' description.
                                                        _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", _dr("ICC_DATA").ToString.Replace("_", " "), False, False, ""))

                                                    End If
                                                End If
                                            End If
                                        End If

                                    Case "FULLABEL"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString.Replace("_", " ")) Then
                                                ' FULLABEL shows its text in the value column with
                                                ' no description and does not advance the counter.
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", _dr("ICC_DATA").ToString.Replace("_", " "), False, False, ""))
                                            End If
                                        End If

                                    Case "DBLTEXTAREA"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            ' Same ">" rule as in narrative mode: ">" alone is
                                            ' skipped, and "left>right" reads "left,right".
                                            If (Not IsDBNull(_dr("ICC_DATA")) AndAlso _dr("ICC_DATA") <> ">") Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("icc_data").ToString.Replace(">", ","), False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            End If
                                        End If

                                    ' Images pass the hospital WebImagePath to CreateNewTableRow
                                    ' and do not advance the counter.
                                    Case "IMAGE"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString())) Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", _dr("ICC_DATA").ToString(), False, False, _HospitalSettingsDto.WebImagePath))
                                            End If
                                        End If

                                    ' Same handling as IMAGE: any non-empty value is passed on
                                    ' with WebImagePath, and the counter does not advance.
                                    Case "IMAGEEDITOR", "IMAGEDRAW" 'for Image editor & draw from DB
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            If (Not String.IsNullOrEmpty(_dr("ICC_DATA").ToString())) Then
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, "", _dr("ICC_DATA").ToString(), False, False, _HospitalSettingsDto.WebImagePath))
                                            End If
                                        End If


                                    ' CHECKBOXLIST is handled only in table mode; inside a
                                    ' narrative group it is dropped.
                                    Case "CHECKBOXLIST"
                                        Dim _dr As DataRow
                                        _dr = _dtPageData.Select("EDN_SLNO=" & _drPageDesignForType("EDN_SLNO")).FirstOrDefault
                                        If (Not IsNothing(_dr)) Then
                                            ' "|" alone means nothing was selected and is skipped.
                                            ' Otherwise the separators become commas, so "a|b"
                                            ' reads "a,b" and "a|" reads "a,".
                                            If (Not IsDBNull(_dr("ICC_DATA")) AndAlso _dr("ICC_DATA") <> "|") Then
                                                ' Example: "a|b|c" shows "a,b,c".
                                                _Table.Controls.Add(CreateNewTableRow(_rowCountU, _drPageDesignForType("Labeled"), _dr("ICC_DATA").ToString.Replace("|", ","), False, False, ""))
                                                _rowCountU = _rowCountU + 1
                                            End If

                                        End If
                                    ' The label text is written as raw HTML into a LeftDiv cell,
                                    ' beside an empty RightDiv label cell. The counter does not
                                    ' advance.
                                    Case "LABEL"
                                        ' LABEL uses only the design row and looks up no saved
                                        ' value, so the label appears in every save point that has
                                        ' data.
                                        Dim headerBuilder As New StringBuilder
                                        If Not String.IsNullOrEmpty(_drPageDesignForType("Labeled")) Then
                                            ' AppendLine puts line breaks between the div tags and
                                            ' the label, which HTML treats as whitespace.
                                            headerBuilder.AppendLine("<div class='LeftDiv'>")
                                            headerBuilder.AppendLine(_drPageDesignForType("Labeled"))
                                            headerBuilder.AppendLine("</div>")

                                            Dim _LabelRow As New HtmlTableRow
                                            Dim _LabelCell As New HtmlTableCell
                                            _LabelCell.InnerHtml = headerBuilder.ToString()
                                            ' This row gets no class, so the hiding pass below
                                            ' counts it neither as content nor as a heading. A
                                            ' pending HeadRow or SubRow before it can still be
                                            ' hidden.
                                            _LabelRow.Controls.Add(_LabelCell)

                                            _LabelCell = New HtmlTableCell
                                            ' The builder is cleared and reused for the right-hand
                                            ' cell, which holds an empty label element.
                                            headerBuilder.Clear()
                                            headerBuilder.AppendLine("<div class='RightDiv'>")
                                            headerBuilder.AppendLine("<label >")
                                            headerBuilder.AppendLine("</label>")
                                            headerBuilder.AppendLine("</div>")
                                            _LabelCell.InnerHtml = headerBuilder.ToString()
                                            _LabelRow.Controls.Add(_LabelCell)
                                            _Table.Controls.Add(_LabelRow)

                                        End If
                                End Select

                            End If
                        End If
                    Next

                    'Write the last and remaining variable values of previous record to view.
                    If (IpChiefComp = True) Then
                        ' A group still open when the design rows run out was never flushed by the
                        ' level check, so it is written here. Unlike the flush inside the loop,
                        ' this one also sets word-break on the cell.
                        If (_CCSubHead = True) Then
                            ' The last group of the save point is written into the cell created
                            ' when that group opened.
                            _TableCell.InnerHtml = _CCData
                            _TableCell.Style.Add("word-break", "break-word")
                            _TableRow.Controls.Add(_TableCell)
                            _TableCell.Attributes.Add("colspan", "3")
                            _TableRow.Attributes.Add("class", "DataSetRow")
                            _Table.Controls.Add(_TableRow)
                        End If
                        _CCSubHead = False
                    End If


                    ' Sentinel row added after all content, so the pass below can hide a heading
                    ' or subheading still pending at the very end. The pass also hides the
                    ' sentinel itself.
                    Dim SaveP As New HtmlTableRow()
                    ' The dummyRow class is how the pass recognises the end of the table.
                    SaveP.Attributes.Add("class", "dummyRow")
                    _Table.Controls.Add(SaveP)
                    ' The pass starts with nothing pending for each save point's table.
                    IHead = False
                    DataHead = 0
                    LastHead = False
                    LastPos = 0
                    ' Hides headings left with nothing under them. A HeadRow hides the previous
                    ' HeadRow when no DataSetRow came after it. A SubRow hides the previous
                    ' pending SubRow. A new HeadRow also hides a pending SubRow. Only rows with
                    ' class DataSetRow count as content and clear both flags. Example with classes
                    ' HeadRow, SubRow, HeadRow, DataSetRow, dummyRow: rows 0 and 1 are hidden, row
                    ' 2 stays, and the dummy row is hidden.
                    For _j As Integer = 0 To _Table.Rows.Count - 1
                        ' For a row with no class attribute, such as a LABEL row, the lookup gives
                        ' Nothing, which matches none of the checks below.
                        rowType = _Table.Rows(_j).Attributes.Item("class")
                        If _Table.Rows(_j).Attributes.Item("class") = "HeadRow" Then
                            If IHead = True Then
                                ' A second HeadRow with no content since the first hides the first
                                ' one.
                                _Table.Rows(DataHead).Visible = False
                            End If
                            IHead = True
                            ' Remembers this heading as pending until a DataSetRow follows.
                            DataHead = _j
                            If LastHead = True Then
                                ' A SubRow still pending when a new HeadRow arrives is hidden,
                                ' since nothing was shown under it.
                                _Table.Rows(LastPos).Visible = False
                                LastHead = False
                            End If
                        End If
                        If _Table.Rows(_j).Attributes.Item("class") = "SubRow" Then
                            If LastHead = True Then
                                ' For two SubRows in a row with no content between them, the
                                ' earlier one is hidden.
                                _Table.Rows(LastPos).Visible = False
                            End If
                            LastHead = True
                            LastPos = _j
                        End If
                        If _Table.Rows(_j).Attributes.Item("class") = "DataSetRow" Then

                            ' Content clears both pending marks, so the headings above it stay
                            ' visible.
                            IHead = False
                            LastHead = False
                        End If
                        If _Table.Rows(_j).Attributes.Item("class") = "dummyRow" Then
                            If LastHead = True Then
                                _Table.Rows(LastPos).Visible = False
                            End If
                            If IHead = True Then
                                _Table.Rows(DataHead).Visible = False
                            End If
                            ' The sentinel row is hidden in every case.
                            _Table.Rows(_j).Visible = False
                        End If
                    Next

                    ' The table goes into _Div after its caption, so each save point reads caption
                    ' first, then rows, then the user line.
                    _Div.Controls.Add(_Table)

                    'Add Name of the user
                    If (New SettingsDAL).GetHospitalSettings("").ShowUserLog Then
                        ' Shown only when ShowUserLog is set. That flag is read through a new
                        ' SettingsDAL for every save point with data, not from the settings loaded
                        ' at the start. Both names are HtmlEncoded.
                        _CreateDiv = New HtmlGenericControl("div")
                        _CreateDiv.Attributes.Add("class", "DashBoardNarration")
                        ' UserName and _TimeN were read from this save point's row at the top of
                        ' the loop, so each user line matches its own table.
                        _CreateDiv.InnerHtml = "<div style='float:right;color:black' class='clsUsername'>For. " & HttpUtility.HtmlEncode(UserName) & "<br />  Entered by : " & HttpUtility.HtmlEncode(_TimeN) & "</div>"
                        _Div.Controls.Add(_CreateDiv)

                    End If

                End If
            Next

            ' _Div is placed under the optional heading once every save point has been processed.
            _HeadData.Controls.Add(_Div)

            ' History shown without a caller is wrapped in _MainDiv with its own clickable
            ' heading; every other case returns the block alone.
            If String.IsNullOrEmpty(Callfrom) AndAlso _DivLabelHead = "History" Then
                _MainDiv.Controls.Add(_HeadData)
                ' The History wrapper is returned with the clickable heading first and the block
                ' after it.
                Return _MainDiv
            Else
                ' Every other section, and History when Callfrom is set, returns the block without
                ' the outer wrapper.
                Return _HeadData
            End If


        Catch ex As Exception
            ' Any failure, including the Convert and Split exceptions noted above, is logged and
            ' turns the whole dashboard into Nothing, so callers must allow a Nothing result.
            _oAppSettings.SaveTextToFile("EMRIPDynamicPageGenerationBLL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        End Try
    End Function

End Class
