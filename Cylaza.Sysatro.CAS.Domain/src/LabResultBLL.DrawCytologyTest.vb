' Builds the HTML body of a cytology lab report and merges it into a caller-supplied template
' string. The result rows come from GetCytologyResultPrintingDetails. Each row becomes its own set
' of nested tables, and which lines appear depends on "Y" flag columns. The finished markup
' replaces the [LabresultData] placeholder, and the first row's PDC_DESC replaces [TestName]. The
' template is passed ByRef, so the caller's variable holds every replacement made before the
' method returns. On any exception the method logs through AppSettings and returns an empty
' string, while the caller's template may already hold some replacements.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Net
Imports FentaVo.Sysatro.Security
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.SqlDataLayer.SQLHelper

Partial Public Class LabResultBLL
    ''' <summary>
    ''' The three keys go unchanged to GetCytologyResultPrintingDetails. _FileData must already
    ''' contain the placeholders to be filled. Because it is ByRef, the caller's string and the
    ''' returned string are the same merged text on success. On failure the return value is "", but
    ''' _FileData keeps whatever replacements ran before the error. A Nothing template makes the
    ''' first Replace throw, which the Catch turns into "".
    ''' </summary>
    Public Function DrawCytologyTest(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByRef _FileData As String) As String
        ' Created before the Try so the Catch block can still use it for logging, whichever step
        ' fails.
        Dim _AppSettings As New AppSettings
        Dim _ResultTable As DataTable
        Dim sReportContent As String
        Dim distinctTable As DataTable
        ' _DataRow is the loop variable over result rows. _Count numbers only the squamous-cell
        ' items. Main_cnt is reused as the item counter for the glandular, organism,
        ' non-neoplastic and categorical lists, and is set back to 0 before each list that
        ' restarts numbering.
        Dim _DataRow As DataRow, _Count As Integer
        Dim chkspecimen As Boolean
        ' These three flags are declared outside the row loop, so they hold their last values
        ' across iterations until they are reset for each row further down.
        Dim chked_Tenative As Boolean, chked_Specif As Boolean
        Dim Main_cnt As Integer
        Try
            ' If the lookup returns Nothing, the .Rows access below throws. Control then goes to
            ' the Catch, which returns "".
            _ResultTable = GetCytologyResultPrintingDetails(bmcslno, bmccnt, pdcode)
            ' Starts the accumulator empty so that every &= below appends to a defined string.
            sReportContent = ""
            ' With zero rows the method skips all table building and writes a fixed "No Result
            ' Found" table instead, through the Else branch.
            If _ResultTable.Rows.Count > 0 Then

                Dim dv As DataView = New DataView(_ResultTable)
                ' ToTable with True as the first argument keeps only the distinct values of
                ' LT_CODE. For example, rows with codes A, A and B give a two-row table holding A
                ' and B.
                distinctTable = dv.ToTable(True, "LT_CODE")
                ' Only the first row's PDC_DESC is used, even when several rows exist. Option
                ' Strict Off lets the Object item convert implicitly to String. A DBNull value
                ' would fail that conversion and send control to the Catch.
                _FileData = _FileData.Replace("[TestName]", _ResultTable.Rows(0).Item("PDC_DESC"))
                ' One div wraps the tables of all rows and is closed only after the loop ends, so
                ' every row's table sits inside the same container.
                sReportContent &= "<div>"
                ' Each row appends a complete, self-contained outer table. Two result rows
                ' therefore produce two report blocks stacked inside the div, each with its own
                ' clinical, findings and recommendation sections.
                For Each _DataRow In _ResultTable.Rows
                    ' This outer table has these rows in order: the header section (diagnosis,
                    ' specimen, adequacy and smear), the microscopic-findings section, a spacer
                    ' row, and the recommendation row. Both content rows use colspan 2 to span the
                    ' full width.
                    sReportContent &= "<table style='margin-top: 0px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    sReportContent &= "<tr> "
                    sReportContent &= "<td nowrap colspan='2'>"
                    sReportContent &= "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    sReportContent &= "<tr> "
                    ' The header section is split 70/30. The left cell holds the clinical
                    ' diagnosis and specimen text, and the right cell holds the adequacy and smear
                    ' lines.
                    sReportContent &= "<td style='width:70%;'> "
                    ''1st table start here
                    sReportContent &= "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    sReportContent &= "<tr> "
                    sReportContent &= "       <td nowrap width='5%'>Clinical Diagnosis</td>"
                    ' Convert.ToString turns a DBNull value into an empty string instead of
                    ' throwing. HtmlEncode escapes characters such as < and &, so free-text
                    ' entered for the clinical diagnosis cannot alter the surrounding markup.
                    sReportContent &= "       <td   style='font-size: 12px;'>&nbsp;:&nbsp;&nbsp;&nbsp;" & WebUtility.HtmlEncode(Convert.ToString(_DataRow.Item("CYC_CLINICAL"))) & "</td>"
                    sReportContent &= "</tr>"
                    sReportContent &= "<tr> "
                    ' An empty spacer row 10px high separates the two label/value rows. Its
                    ' colspan of 2 matches the two-cell rows around it.
                    sReportContent &= "       <td colspan='2' style='height:10px;' nowrap width='5%'></td>"
                    sReportContent &= "</tr>"
                    sReportContent &= "<tr> "
                    sReportContent &= "       <td nowrap width='1%'>Specimen Received</td>"
                    ' The specimen text is converted and encoded the same way as the clinical
                    ' diagnosis, so a null value prints as nothing after the colon.
                    sReportContent &= "       <td   style='font-size: 12px;'>&nbsp;:&nbsp;&nbsp;&nbsp;" & WebUtility.HtmlEncode(Convert.ToString(_DataRow.Item("CYC_SPECIMEN"))) & "</td>"
                    sReportContent &= "</tr>"
                    sReportContent &= "</table> "
                    sReportContent &= "</td> "
                    ' The right 30% cell gets its own table holding exactly two rows: one chosen
                    ' from the adequacy chain below and one from the smear chain.
                    sReportContent &= "<td style='width:30%;'> "
                    sReportContent &= "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    '' '' ''Speciman Adequacy Start
                    If _DataRow.Item("CYC_SPC_ADEQUACY_SAT").ToString.Trim.ToUpper = "Y" Then
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td nowrap width='2px'></td>"
                        sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Speciman Adequacy is Satisfactory</span></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "</tr>"
                    ElseIf _DataRow.Item("CYC_SPC_ADEQUACY_UNSAT").ToString.Trim.ToUpper = "Y" Then
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td nowrap width='2px'></td>"
                        sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Speciman Adequacy is Unsatisfactory</span></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "</tr>"
                    Else
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "</tr>"
                    End If
                    '' '' ''Speciman Adequacy End
                    '' '' ''Smear Start
                    If _DataRow.Item("CYC_SPC_ADEQUACY_CSMEAR").ToString.Trim.ToUpper = "Y" Then
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td nowrap width='2px'></td>"
                        sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Smear is Conventional Smear</span></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "</tr>"
                    ElseIf _DataRow.Item("CYC_SPC_ADEQUACY_LBSMEAR").ToString.Trim.ToUpper = "Y" Then
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td nowrap width='2px'></td>"
                        sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Smear is Liquid Based Smear</span></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "</tr>"
                    Else
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "</tr>"
                    End If
                    '' '' ''Smear End
                    sReportContent &= "</table> "
                    sReportContent &= "</td> "
                    sReportContent &= "</tr> "
                    sReportContent &= "</table> "
                    sReportContent &= "</td>"
                    sReportContent &= "</tr>"
                    ''2nd table start here
                    sReportContent &= "<tr> "
                    sReportContent &= "<td nowrap colspan='2'>"
                    sReportContent &= "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    sReportContent &= "<tr> "
                    ' The findings area is split 49/2/49. The left 49% holds the epithelial
                    ' (squamous and glandular) lists, the 2% cell is an empty gap, and the right
                    ' 49% holds section II and the categorical diagnosis.
                    sReportContent &= "<td style='width:49%;'> "
                    ' A small table holding only the "Microscopic Findings" heading between two
                    ' spacer rows. It is written for every row, even when no finding flag is set.
                    sReportContent &= "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    sReportContent &= "<tr> "
                    sReportContent &= "       <td style='height:10px;'></td>"
                    sReportContent &= "       <td style='height:10px;'></td>"
                    sReportContent &= "</tr>"
                    sReportContent &= "<tr> "
                    sReportContent &= "       <td style='height:20px;font-weight:bold;Vertical-align:middle;width:1px;text-align:left;'>Microscopic Findings</td>"
                    sReportContent &= "       <td style='height:10px;'></td>"
                    sReportContent &= "</tr>"
                    sReportContent &= "<tr> "
                    sReportContent &= "       <td style='height:10px;'></td>"
                    sReportContent &= "       <td style='height:10px;'></td>"
                    sReportContent &= "</tr>"
                    sReportContent &= "</table>"
                    ' The table for the left-column lists is always opened and always closed after
                    ' the glandular block, whether or not any finding is printed, so the markup
                    ' stays balanced.
                    sReportContent &= "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    ''''Epithelial Cell Abnormality
                    If _DataRow.Item("CYC_ASC").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_LSIL").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_HSIL").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_CARCINOMA").ToString.Trim.ToUpper = "Y" Then
                        ' The "I." heading and the "Squamous Cells" subheading appear when any of
                        ' the four group flags (ASC, LSIL, HSIL, CARCINOMA) is Y. The numbered
                        ' items below test other, more specific columns. Only CYC_CARCINOMA is
                        ' both a group flag and an item flag.
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td nowrap width='5px'>I.</td>"
                        sReportContent &= "       <td   style='font-size: 12px;'>Ephithelial cell abnormally</td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "</tr>"
                        ' Spacer rows use four 10px cells, matching the four cells of the item
                        ' rows, so every row in this table has the same column count.
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "</tr>"
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td nowrap width='2px'></td>"
                        sReportContent &= "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Squamous Cells</span></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "</tr>"
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "</tr>"
                        ''''Inner options Squamous Cells Start
                        _Count = 0
                        ' The first squamous item has no spacer row before it, because the
                        ' subheading block already ends with one. Every later item starts with its
                        ' own spacer so the items stay evenly spaced.
                        If _DataRow.Item("CYC_ASC_US").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            ' Numbers come from _Count at the moment an item prints, so they stay
                            ' consecutive among the items shown. For example, with ASC_US N, ASC_H
                            ' Y and HSIL_INVASION Y, ASC-H prints as "1." and the invasion line as
                            ' "2.". The text spans two cells, and a final empty cell keeps four
                            ' cells per row.
                            sReportContent &= "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical Squamous cells of undetermined significance (ASC-US)</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        ' _Count is incremented before the text is built, so this item shows 1
                        ' when it is the first flag set and 2 when ASC-US was printed before it.
                        If _DataRow.Item("CYC_ASC_H").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;A typical Squamous cells cannot exclude HSIL (ASC-H)</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        ' This follows the same pattern as the items above: a spacer row, then a
                        ' numbered row. The order of these If blocks fixes the printed order, and
                        ' reordering them changes the numbering.
                        If _DataRow.Item("CYC_LSIL_CINI").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Low grade Squamous intraephithelial lesion encompassing HPV/mild dy splasia</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_HSIL_ENCOMPASS").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;High grade Squamous intraephithelial lesion encompassing CIS / CIN2 and CIN3</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_HSIL_INVASION").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;High grade Squamous intraephithelial lesion with features suspicious for invasion</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        ' CYC_CARCINOMA also opens the group on its own. With only this flag set,
                        ' the output is the "I." heading, the subheading and the single item "1.
                        ' Squamous cell Carcinoma".
                        If _DataRow.Item("CYC_CARCINOMA").ToString.Trim.ToUpper = "Y" Then
                            _Count += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & _Count.ToString & ".&nbsp;Squamous cell Carcinoma</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        ''''Inner options Squamous Cells End
                    End If
                    ''''Epithelial Cell Abnormality
                    '''''Glandular Cell Start
                    If _DataRow.Item("CYC_NOS").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_NEOPLAST").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_AIS").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_ADENO_CARCI").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_NEOPLASM").ToString.Trim.ToUpper = "Y" Then
                        ' The glandular group opens when any of its five group flags (NOS,
                        ' NEOPLAST, AIS, ADENO_CARCI, NEOPLASM) is Y. It begins with a spacer
                        ' because the squamous block may sit directly above it in the same table.
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "</tr>"
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td nowrap width='2px'></td>"
                        ' Unlike the squamous block, no "I." heading precedes this subheading, so
                        ' a report with only glandular findings shows "Glandular Cells" directly
                        ' under "Microscopic Findings".
                        sReportContent &= "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Glandular Cells</span></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "</tr>"
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "</tr>"
                        ''''Inner options Glandular Cells  Start
                        Main_cnt = 0
                        '''''''''NOS Start
                        If _DataRow.Item("CYC_NOS_ENDOCERVICAL").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            ' The numbering runs across all glandular sub-kinds (NOS, NEOPLAST,
                            ' AIS, ADENO_CARCI, NEOPLASM) as one list. For example,
                            ' NOS_ENDOMETRIAL Y, AIS Y and ADENO_CARCI_OTHER Y print as items 1, 2
                            ' and 3.
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;A typical NOS - Endocervical</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_NOS_ENDOMETRIAL").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;A typical NOS - Endometrial</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_NOS_GLANDULAR").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;A typical NOS - Glandular</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        '''''''''NOS END 
                        '''''''''NEOPLAST Start
                        If _DataRow.Item("CYC_NEOPLAST_CERVICAL").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;A typical Fav or Neoplastic - Endocervical</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_NEOPLAST_GLANDULAR").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;A typical Fav or Neoplastic - Glandular</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        '''''''''NEOPLAST End'
                        '''''''''AIS Start
                        If _DataRow.Item("CYC_AIS").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Endocervical Adenocarcinoma in Silu (AIS)</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        '''''''''AIS End'
                        '''''''''ADENO_CARCI Start
                        If _DataRow.Item("CYC_ADENO_CARCI_CERVICAL").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Adenocarcinoma - Endocervical</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_ADENO_CARCI_METRIAL").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Adenocarcinoma - Endometrial</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_ADENO_CARCI_OTHER").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Adenocarcinoma - Other</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        '''''''''ADENO_CARCI End'
                        If _DataRow.Item("CYC_NEOPLASM").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Other Malignant Neoplasm</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                    End If
                    ' These lines close the left-column list table and its 49% cell, then write
                    ' the empty 2% gap cell between the two columns.
                    sReportContent &= "</table> "
                    sReportContent &= "</td> "
                    sReportContent &= "<td style='width:2%;'> "
                    sReportContent &= "</td> "
                    sReportContent &= "<td style='width:49%;'> "
                    ''''3rd table start here
                    sReportContent &= "<table style='margin-top: 5px;' width='100%'   cellspacing='0' cellpadding='0' >"
                    ' These values are reset for every row, because the variables live outside the
                    ' loop. Without the reset, a True from one row would make the next row print
                    ' section II or the categorical heading even with no flags of its own.
                    chked_Tenative = False
                    chked_Specif = False
                    chkspecimen = False
                    Main_cnt = 0
                    ''''First tenative start here
                    If _DataRow.Item("CYC_ORG_TRICHOMONAS").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_ORG_CANDIDA").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_ORG_ACTINOMYCES").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_ORG_FLORA").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_ORG_HERPES").ToString.Trim.ToUpper = "Y" Then
                        ' Set when any of the five organism columns is Y. It controls the
                        ' "Organisms" subheading and, together with chked_Specif, the whole
                        ' section II.
                        chked_Tenative = True
                    End If
                    If _DataRow.Item("CYC_INFLAMATION").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_RADIATION").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_IUCD").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_ATROPHY").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_HYSTERECTOMY").ToString.Trim.ToUpper = "Y" Then
                        ' Set when any of the five non-neoplastic columns is Y. It controls the
                        ' "Other non-neoplastic findings" block.
                        chked_Specif = True
                    End If
                    If _DataRow.Item("CYC_CAT_DIAGNOSIS").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_CAT_DIAGNOSIS_ECA").ToString.Trim.ToUpper = "Y" Or _
                       _DataRow.Item("CYC_CAT_DIAGNOSIS_OTHER").ToString.Trim.ToUpper = "Y" Then
                        ' Set when any of the three categorical-diagnosis columns is Y. It
                        ' controls the "Categorical Diagnosis" block.
                        chkspecimen = True
                    End If
                    ' Section II, with its "II." heading, is written when there are organism
                    ' findings, non-neoplastic findings, or both. With neither, the right column
                    ' stays an empty table.
                    If chked_Tenative = True Or chked_Specif = True Then
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "</tr>"
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td  colspan='2' style='font-size: 12px;'>II.&nbsp;Negative for intraephithelial lesion or malignancy</td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "       <td style=''></td>"
                        sReportContent &= "</tr>"
                        sReportContent &= "<tr> "
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "       <td style='height:10px;'></td>"
                        sReportContent &= "</tr>"
                        ' The subheading prints only when an organism flag is set. With only
                        ' non-neoplastic findings, the "II." heading is followed directly by the
                        ' non-neoplastic block.
                        If chked_Tenative = True Then
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Organisms</span></td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        ' Organism numbering continues from Main_cnt, which was reset to 0 for
                        ' this row, so the first organism shown is 1. Each organism row has a
                        ' leading spacer, because the "Organisms" subheading has none after it.
                        If _DataRow.Item("CYC_ORG_TRICHOMONAS").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            ' For example, with TRICHOMONAS N, CANDIDA Y and HERPES Y, Candida
                            ' prints as "1." and Herpes as "2.".
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Organisms consistent with Trichomonas Vaginals</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_ORG_CANDIDA").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Fungal organism morphologically consistent with Candida</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_ORG_ACTINOMYCES").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Bacteria morphologically consistent with Actinomyces</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_ORG_FLORA").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Shift in flora suggestive bacterial vaginosis</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        If _DataRow.Item("CYC_ORG_HERPES").ToString.Trim.ToUpper = "Y" Then
                            Main_cnt += 1
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td colspan='2' style=''>" & Main_cnt.ToString & ".&nbsp;Cell changes consistent with Herpes Simplex Virus</td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                        End If
                        ''''First tenative start end
                        ''''Second non-neoplastic start here
                        If chked_Specif = True Then
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Other non-neoplastic findings</span></td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>&nbsp;&nbsp;&nbsp;Reactive cellular associated with, </span></td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                            ' The counter restarts, so reactive-change reasons are numbered from 1
                            ' no matter how many organisms were listed. For example, two organisms
                            ' print as 1 and 2, and then Atrophy alone prints as 1.
                            Main_cnt = 0
                            If _DataRow.Item("CYC_INFLAMATION").ToString.Trim.ToUpper = "Y" Then
                                Main_cnt += 1
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "</tr>"
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td nowrap width='2px'></td>"
                                ' The extra &nbsp; indentation places these lines under the
                                ' "Reactive cellular associated with," line. The empty third cell
                                ' keeps four cells per row, matching the spacer rows.
                                sReportContent &= "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Main_cnt.ToString & ".&nbsp;Inflammation</td>"
                                ' This third cell is styled but empty. The numbered text sits in
                                ' the second cell without colspan, which differs from the organism
                                ' rows.
                                sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                sReportContent &= "       <td style=''></td>"
                                sReportContent &= "</tr>"
                            End If
                            If _DataRow.Item("CYC_RADIATION").ToString.Trim.ToUpper = "Y" Then
                                Main_cnt += 1
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "</tr>"
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td nowrap width='2px'></td>"
                                ' Same layout as the inflammation line. The number shown depends
                                ' on how many earlier reasons in this list were set; for example,
                                ' it is 1 when inflammation is not Y.
                                sReportContent &= "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Main_cnt.ToString & ".&nbsp;Radiation</td>"
                                sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                sReportContent &= "       <td style=''></td>"
                                sReportContent &= "</tr>"
                            End If
                            If _DataRow.Item("CYC_IUCD").ToString.Trim.ToUpper = "Y" Then
                                Main_cnt += 1
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "</tr>"
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td nowrap width='2px'></td>"
                                sReportContent &= "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Main_cnt.ToString & ".&nbsp;IUCD</td>"
                                sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                sReportContent &= "       <td style=''></td>"
                                sReportContent &= "</tr>"
                            End If
                            If _DataRow.Item("CYC_ATROPHY").ToString.Trim.ToUpper = "Y" Then
                                Main_cnt += 1
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "</tr>"
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td nowrap width='2px'></td>"
                                sReportContent &= "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Main_cnt.ToString & ".&nbsp;Atrophy</td>"
                                sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                sReportContent &= "       <td style=''></td>"
                                sReportContent &= "</tr>"
                            End If
                            ' The last reason in the list. With all five reasons set, this prints
                            ' as item 5.
                            If _DataRow.Item("CYC_HYSTERECTOMY").ToString.Trim.ToUpper = "Y" Then
                                Main_cnt += 1
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "</tr>"
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td nowrap width='2px'></td>"
                                sReportContent &= "       <td style=''>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Main_cnt.ToString & ".&nbsp;Glandular Cells Status Post - Hysterectomy</td>"
                                sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                sReportContent &= "       <td style=''></td>"
                                sReportContent &= "</tr>"
                            End If
                        End If
                        ''''Second non-neoplastic End here
                        If chkspecimen = True Then
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "       <td style='height:10px;'></td>"
                            sReportContent &= "</tr>"
                            sReportContent &= "<tr> "
                            sReportContent &= "       <td nowrap width='2px'></td>"
                            sReportContent &= "       <td   style='height:20px;font-weight:bold;Vertical-align:middle;text-align:left;'><span style='border-bottom:1px solid #000;'>Categorical Diagnosis</span></td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "       <td style=''></td>"
                            sReportContent &= "</tr>"
                            ' The counter is reset again so the categorical items start at 1,
                            ' independent of the organism and non-neoplastic lists.
                            Main_cnt = 0
                            If _DataRow.Item("CYC_CAT_DIAGNOSIS").ToString.Trim.ToUpper = "Y" Then
                                Main_cnt += 1
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "</tr>"
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td nowrap width='2px'></td>"
                                ' These items use three &nbsp; of indentation rather than the five
                                ' used under the reactive-change lead-in, because there is no
                                ' intermediate lead-in line here.
                                sReportContent &= "       <td style=''>&nbsp;&nbsp;&nbsp;" & Main_cnt.ToString & ".&nbsp;Negative for intraepithelial Lesion or Malignancy</td>"
                                sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                sReportContent &= "       <td style=''></td>"
                                sReportContent &= "</tr>"
                            End If
                            If _DataRow.Item("CYC_CAT_DIAGNOSIS_ECA").ToString.Trim.ToUpper = "Y" Then
                                Main_cnt += 1
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "</tr>"
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td nowrap width='2px'></td>"
                                sReportContent &= "       <td style=''>&nbsp;&nbsp;&nbsp;" & Main_cnt.ToString & ".&nbsp;Epithelial Cell Abnormality</td>"
                                sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                sReportContent &= "       <td style=''></td>"
                                sReportContent &= "</tr>"
                            End If
                            ' With all three categorical flags set, the items print as 1, 2 and 3
                            ' in the order Negative, Epithelial Cell Abnormality, Other.
                            If _DataRow.Item("CYC_CAT_DIAGNOSIS_OTHER").ToString.Trim.ToUpper = "Y" Then
                                Main_cnt += 1
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "       <td style='height:10px;'></td>"
                                sReportContent &= "</tr>"
                                sReportContent &= "<tr> "
                                sReportContent &= "       <td nowrap width='2px'></td>"
                                sReportContent &= "       <td style=''>&nbsp;&nbsp;&nbsp;" & Main_cnt.ToString & ".&nbsp;Other</td>"
                                sReportContent &= "       <td   style='height:20px;Vertical-align:middle;text-align:left;'></td>"
                                sReportContent &= "       <td style=''></td>"
                                sReportContent &= "</tr>"
                            End If
                        End If
                    End If
                    ' Closes, in reverse order of opening, the right column's table, its 49% cell,
                    ' the findings row, the findings table, the colspan cell and the second outer
                    ' row.
                    sReportContent &= "</table> "
                    sReportContent &= "</td> "
                    sReportContent &= "</tr>"
                    sReportContent &= "</table> "
                    sReportContent &= "</td> "
                    sReportContent &= "</tr> "
                    sReportContent &= "<tr> "
                    ' A 10px spacer between the findings section and the recommendation line.
                    sReportContent &= "       <td colspan='2' style='height:10px;' nowrap width='5%'></td>"
                    sReportContent &= "</tr>"
                    sReportContent &= "<tr> "
                    ' The recommendation text is HTML-encoded like the clinical fields, and a
                    ' DBNull value prints as an empty value after the colon.
                    sReportContent &= "       <td  colspan='2'  style='font-size: 12px;'>Interpretation / Recommendation&nbsp;:&nbsp;&nbsp;&nbsp;" & WebUtility.HtmlEncode(Convert.ToString(_DataRow.Item("CYC_RECOMMEND"))) & "</td>"
                    sReportContent &= "</tr>"
                    ' Closes this row's outer table, so the next loop iteration starts a new,
                    ' independent block.
                    sReportContent &= "</table>"
                Next
                ' Closes the wrapper div only after all rows have been appended.
                sReportContent &= "</div>"
            Else
                ' This branch clears the [TestGroup] placeholder and leaves [TestName] untouched,
                ' because no row is available to supply a description.
                _FileData = _FileData.Replace("[TestGroup]", "")
                ' With no rows, the data placeholder receives this one-cell table instead of an
                ' empty string.
                sReportContent = "<table><tr><td>No Result Found</td></tr></table>"
            End If
            ' Both branches reach this line. String.Replace substitutes every occurrence of the
            ' placeholder, and a template without it comes back unchanged apart from the earlier
            ' replacements.
            _FileData = _FileData.Replace("[LabresultData]", sReportContent.ToString)
            ' The returned string is the same value now held in the caller's ByRef variable.
            Return _FileData
        Catch ex As Exception
            ' The log line combines a fixed class label, the running method's name obtained
            ' through reflection, the exception message and its source. The stack trace is not
            ' included. Returning "" lets callers tell a failure apart from the "No Result Found"
            ' case, which still returns the filled template.
            _AppSettings.SaveTextToFile("LabResultBll : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", " & "Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return ""
        End Try
    End Function
End Class
