' Saves a radiology result entry as one all-or-nothing OleDb transaction against an Oracle
' database. It walks parallel comma-separated lists of pd code, bill serial and bill count, taken
' from the optional arguments or from the DTO. For each item it finds or creates the scanresult
' row. It then writes contrast, film and medication rows according to their Saved and Removed
' flags and updates the report text. It also updates the booking status, the bill detail on-call
' flag, assigned doctors and attachments, and adds an APPLOG audit row. The work commits only
' after the last item. Any exception rolls everything back, logs it and makes the function return
' Nothing.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class RadiologyDAL
#Region "Radiology Result Save DCL"

    ''' <summary>
    ''' Returns the same DTO it was given, with ScanNo set to the scan number of the last item
    ''' processed, or Nothing when any step fails. sPdCode, sBmcSlno and sBmcCnt are comma-separated
    ''' lists read by the same index, so the bill serial and count lists need at least as many
    ''' entries as the pd code list, or an index error rolls the save back. An empty argument falls
    ''' back to the matching DTO value. sAssignedDoctors is a comma-separated list of doctor codes;
    ''' when it is empty, existing doctor rows are left as they are.
    ''' </summary>
    Public Function SaveResultEntry(ByVal RadResultEntryDTo As RadiologyResultMainDTO, Optional ByVal sAssignedDoctors As String = "", Optional ByVal sPdCode As String = "", Optional ByVal sBmcSlno As String = "", Optional ByVal sBmcCnt As String = "") As RadiologyResultMainDTO
        Dim oAppSettings As New AppSettings
        Dim DtCheckScanNo As DataTable
        ' FilmDetl and ContrastDetl collect the descriptions of film and contrast rows written
        ' during the save, for the APPLOG text. They are never reset between items, so each later
        ' audit row repeats the earlier items' descriptions.
        Dim FilmDetl As String
        Dim ContrastDetl As String
        ' The linked values stay empty for a single-item save and are written as empty strings
        ' into the src_linked columns.
        Dim SlinkedBmcSlno As String
        Dim SlinkedBmcCnt As String
        Dim SlinkedPdCode As String
        ' These three arrays are read in parallel by the loop index: the pd code, bill serial and
        ' bill count of one item.
        Dim strBmcslnoToUpdate() As String
        Dim strSLinkedBmcslnoToUpdate() As String
        Dim strBmcCntToUpdate() As String
        Dim sSql As String = ""
        DtCheckScanNo = New DataTable
        FilmDetl = ""
        ContrastDetl = ""
        SlinkedPdCode = ""
        SlinkedBmcSlno = ""
        SlinkedBmcCnt = ""

        ' The connection is opened and the transaction begun before the Try. A failure here
        ' reaches the caller as an exception instead of producing Nothing, and the Finally does
        ' not run for it.
        Dim oSQLConnection As New OleDb.OleDbConnection
        oSQLConnection.ConnectionString = oAppSettings.GetConnectionString
        oSQLConnection.Open()
        Dim sSQLCommand As New OleDb.OleDbCommand
        sSQLCommand.Connection = oSQLConnection
        Dim sSQLTrans As OleDb.OleDbTransaction
        sSQLTrans = oSQLConnection.BeginTransaction
        sSQLCommand.Transaction = sSQLTrans
        Try

            ' Single quotes are doubled because each element is later placed inside quoted SQL
            ' literals. For example, "P1,P2" becomes {"P1","P2"}. An empty string splits into one
            ' empty element, so the loop still runs once.
            If sPdCode <> "" Then
                strBmcslnoToUpdate = sPdCode.Replace("'", "''").Split(",")
            Else
                ' If the DTO value is Nothing, the Replace call below throws, and the Catch turns
                ' the whole save into a Nothing result.
                sPdCode = RadResultEntryDTo.PdCode
                strBmcslnoToUpdate = sPdCode.Replace("'", "''").Split(",")
            End If

            If sBmcSlno <> "" Then
                strSLinkedBmcslnoToUpdate = sBmcSlno.Replace("'", "''").Split(",")
            Else
                sBmcSlno = RadResultEntryDTo.BmcNo
                strSLinkedBmcslnoToUpdate = sBmcSlno.Replace("'", "''").Split(",")
            End If
            If sBmcCnt <> "" Then
                strBmcCntToUpdate = sBmcCnt.Replace("'", "''").Split(",")
            Else
                sBmcCnt = RadResultEntryDTo.BmcCnt
                strBmcCntToUpdate = sBmcCnt.Replace("'", "''").Split(",")
            End If
            ' With more than one item, the first element of each list becomes the linked reference
            ' stored on every item's scanresult row, and ScanNo is cleared so the per-item lookup
            ' decides it. For example, pd codes "P1,P2", serials "B1,B1" and counts "1,2" give a
            ' linked pd code P1, serial B1 and count 1.
            If (strBmcslnoToUpdate.Length > 1) Then
                RadResultEntryDTo.ScanNo = 0
                SlinkedPdCode = strBmcslnoToUpdate(0)
                SlinkedBmcSlno = strSLinkedBmcslnoToUpdate(0)
                SlinkedBmcCnt = strBmcCntToUpdate(0)
            End If

            ' Each pass handles one (bill serial, pd code, bill count) item, all on the same
            ' command and transaction. ScanNo on the DTO is overwritten on every pass.
            For i = 0 To strBmcslnoToUpdate.Length - 1
                With RadResultEntryDTo
                    ' nvl turns a null scan_no into 0, and Val converts the scalar into a Double,
                    ' so a non-zero value means a result row already exists for this item.
                    sSql = "Select nvl(scan_no,0) From scanresult Where   bmc_slno='" & strSLinkedBmcslnoToUpdate(i) & "' and pd_code='" & strBmcslnoToUpdate(i) & "' and bmc_cnt='" & strBmcCntToUpdate(i) & "'"
                    Dim dsum As Double = 0
                    sSQLCommand.CommandText = sSql
                    dsum = Val(sSQLCommand.ExecuteScalar)
                    If dsum <> 0 Then
                        .ScanNo = dsum
                    Else
                        .ScanNo = 0
                        ' When no result row was found, this checks whether the serial is the
                        ' converted serial of another bill. Concatenating "" turns a missing row
                        ' into an empty string, so the test below does not need a null check.
                        sSql = "select bmc_slno from billmast where BMC_CONVSLNO='" & strSLinkedBmcslnoToUpdate(i) & "'"
                        sSQLCommand.CommandText = sSql
                        Dim ssql2 = sSQLCommand.ExecuteScalar & ""

                        ' This branch runs only when a converted bill was found. Its own bmc_slno
                        ' then replaces the list entry, so every later statement for this item
                        ' uses the converted serial.
                        If ssql2 <> "" Then
                            sSql = "Select SRC_LINKEDBMCSLNO From scanresult Where SRC_LINKEDBMCSLNO='" & strSLinkedBmcslnoToUpdate(i) & "' "
                            sSQLCommand.CommandText = sSql
                            Dim sSql3 = sSQLCommand.ExecuteScalar & ""
                            ' The shared linked serial switches to the converted bill number only
                            ' when some result row already names the given serial as its link. The
                            ' new value applies to this item's update and to every later item.
                            If sSql3 <> "" Then
                                SlinkedBmcSlno = ssql2
                            End If
                            strSLinkedBmcslnoToUpdate(i) = ssql2
                            ' This repeats the scan lookup with the converted serial. If it still
                            ' finds nothing, ScanNo stays 0 and a new row is created below.
                            sSql = "Select nvl(scan_no,0) From scanresult Where bmc_slno='" & strSLinkedBmcslnoToUpdate(i) & "' and pd_code='" & strBmcslnoToUpdate(i) & "' and bmc_cnt='" & strBmcCntToUpdate(i) & "'"
                            sSQLCommand.CommandText = sSql
                            dsum = Val(sSQLCommand.ExecuteScalar)
                            .ScanNo = dsum
                        End If
                    End If
                    ' A zero ScanNo means no result row exists for this item, so one is inserted.
                    ' Otherwise the detail rows are reconciled against the existing row.
                    If .ScanNo = 0 Then
                        ' The exclusive lock lasts until commit or rollback. It makes the MAX+1
                        ' read and the insert below a single step for every session taking the
                        ' same lock, so two saves cannot pick the same number. For example, a
                        ' current maximum of 120 gives 121, and an empty table gives 1.
                        sSql = "LOCK TABLE scanresult IN EXCLUSIVE MODE"
                        sSQLCommand.CommandText = sSql
                        sSQLCommand.ExecuteNonQuery()
                        sSql = "SELECT NVL(MAX(scan_no), 0)+1  MaxSlNo  FROM scanresult"
                        sSQLCommand.CommandText = sSql
                        .ScanNo = sSQLCommand.ExecuteScalar
                        ' Clearing the parameters leaves exactly one parameter for the single ?
                        ' placeholder in this insert, the patient name.
                        sSQLCommand.Parameters.Clear()
                        sSql = "                       INSERT INTO scanresult (SCAN_NO,"
                        sSql = sSql & "                           PT_NO,"
                        sSql = sSql & "                           SCAN_DATE,"
                        sSql = sSql & "                           REFDO_CODE,"
                        sSql = sSql & "                           PTC_PTNAME,"
                        sSql = sSql & "                           SA_CODE,"
                        sSql = sSql & "                           PTC_SEX,"
                        sSql = sSql & "                           PTN_YEARAGE,"
                        sSql = sSql & "                           PTN_MONTHAGE,"
                        sSql = sSql & "                           PTN_DAYAGE,"
                        sSql = sSql & "                           FORMID,"
                        sSql = sSql & "                           bmc_slno,"
                        sSql = sSql & "                           pd_code,"
                        sSql = sSql & "                           bmc_cnt,"
                        sSql = sSql & "                           ip_no,"
                        sSql = sSql & "                           US_CODE,"
                        sSql = sSql & "                           SCAN_ENTERED,"
                        sSql = sSql & "                           ou_code,"
                        sSql = sSql & "                           src_mhcode,SRC_RADORDERNO,src_linkedbmcslno,src_linkedbmcCnt,src_linkedpdcode)"
                        ' OleDb binds ? placeholders by position, so the one parameter added below
                        ' fills PTC_PTNAME. Every other value is concatenated into the text.
                        sSql = sSql & "        VALUES (" & .ScanNo & ","
                        sSql = sSql & "                '" & .PtNo & "',"
                        sSql = sSql & "                sysdate,"
                        sSql = sSql & "                       '" & .RefDocCode.Trim & "',"
                        sSql = sSql & "                       ?,"
                        sSql = sSql & "                       '" & .SaCode.Trim & "',"
                        sSql = sSql & "                       '" & .Sex & "',"
                        sSql = sSql & "                " & .YearAge & ","
                        sSql = sSql & "                " & .monthAge & ","
                        sSql = sSql & "                " & .DayAge & ","

                        ' A FormId of zero or less writes the literal '', which Oracle stores as
                        ' NULL.
                        If .FormId > 0 Then
                            sSql = sSql & "                " & .FormId & ","
                        Else
                            sSql = sSql & "                '',"

                        End If
                        ' These per-item values fill the row's own key columns. The src_linked
                        ' columns at the end carry the shared first-item values.
                        sSql = sSql & "                       '" & strSLinkedBmcslnoToUpdate(i).Trim & "',"
                        sSql = sSql & "                       '" & strBmcslnoToUpdate(i).Trim & "',"
                        sSql = sSql & "                       '" & strBmcCntToUpdate(i).Trim & "',"
                        sSql = sSql & "                       '" & .IPNo & "',"
                        sSql = sSql & "                       '" & .UsCode.Trim & "',"
                        sSql = sSql & "                       '" & .RadResultEntered & "',"
                        sSql = sSql & "                       '" & .RadOuCode & "',"
                        sSql = sSql & "                       '" & .Mh_Code & "','" & .RadOrderNo.Trim & "','" & SlinkedBmcSlno & "','" & SlinkedBmcCnt & "','" & SlinkedPdCode & "')"

                        sSQLCommand.CommandText = sSql
                        Dim para As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                        para.Value = .Ptcname.Trim
                        sSQLCommand.Parameters.Add(para)

                        ' A zero row count is turned into an exception so the outer Catch rolls
                        ' back every item.
                        Dim nNum As Integer = sSQLCommand.ExecuteNonQuery
                        If nNum <= 0 Then
                            Throw New Exception("Generated Exception:Scanresult data Not Inserted ")
                        End If
                        sSQLCommand.Parameters.Clear()
                        ' The Finally here is empty, so any exception from the detail inserts goes
                        ' straight to the outer Catch and rollback.
                        Try

                            ' On a new result row only unsaved contrast rows are inserted. They
                            ' are keyed by the DTO's own BmcSlno and RadOrderNo, not by the
                            ' current list item. Their Saved flag is not set afterwards, so each
                            ' pass of the outer loop inserts them again under that pass's ScanNo.
                            For Each ContrastRow In .ListContrastDTO
                                If ContrastRow.Saved = False Then
                                    sSql = " INSERT INTO radiologycontrastdetl (bmc_slno, "
                                    sSql = sSql & "                       bdc_radorderno, "
                                    sSql = sSql & "                       scan_no, "
                                    sSql = sSql & "                       rcd_entrydate, "
                                    sSql = sSql & "                       rcc_contrastpdcode,rcc_reaction,us_code) "
                                    sSql = sSql & "     VALUES ('" & .BmcSlno & "', "
                                    sSql = sSql & "             '" & .RadOrderNo & "', "
                                    sSql = sSql & "             " & .ScanNo & ", "
                                    sSql = sSql & "             sysdate, "
                                    ' Concatenating "" turns a Nothing reaction into an empty
                                    ' string before its quotes are doubled.
                                    sSql = sSql & "             '" & ContrastRow.PdCode & "','" & (ContrastRow.Reaction & "").Replace("'", "''") & "','" & .UsCode & "') "
                                    sSQLCommand.CommandText = sSql
                                    Dim nNum2 As Integer = sSQLCommand.ExecuteNonQuery
                                    ContrastDetl = ContrastDetl + " ,  " + ContrastRow.PdDesc
                                End If
                            Next
                            ' Film rows are keyed by the DTO's BmcSlno, PdCode and BmcCnt. Each
                            ' one is flagged Saved once inserted, so a later pass of the outer
                            ' loop skips it.
                            For Each FilmRow In .ListFilimDTO
                                If FilmRow.Saved = False Then
                                    sSql = "          INSERT INTO radiologyfilmdetl (bmc_slno,"
                                    sSql = sSql & "                                pd_code,"
                                    sSql = sSql & "                                bmc_cnt,"
                                    sSql = sSql & "                                bdc_radorderno,"
                                    sSql = sSql & "                                fl_code,"
                                    sSql = sSql & "                                fln_used,"
                                    sSql = sSql & "                                fln_wasted,"
                                    sSql = sSql & "                                us_code)"
                                    sSql = sSql & "      VALUES ('" & .BmcSlno.Trim & "',"
                                    sSql = sSql & "                             '" & .PdCode.Trim & "',"
                                    sSql = sSql & "                             '" & .BmcCnt.Trim & "',"
                                    sSql = sSql & "                             '" & .RadOrderNo & "',"
                                    sSql = sSql & "                             '" & FilmRow.FlCode & "',"
                                    sSql = sSql & "              " & FilmRow.FilmUsed & ","
                                    sSql = sSql & "              " & FilmRow.FilmWasted & ","
                                    sSql = sSql & "       '" & .UsCode.Trim & "')"
                                    sSQLCommand.CommandText = sSql
                                    Dim nNum2 As Integer = sSQLCommand.ExecuteNonQuery
                                    FilmDetl = FilmDetl + " , " + FilmRow.FlDesc
                                    FilmRow.Saved = True
                                End If
                            Next

                        Finally

                        End Try
                    Else
                        ' For an existing result row, each contrast row takes one of three paths.
                        ' An unsaved row is inserted, a saved row that is not removed is updated,
                        ' and a saved row marked Removed is deleted.
                        Try
                            For Each ContrastRow In .ListContrastDTO
                                If ContrastRow.Saved = False Then
                                    sSql = " INSERT INTO radiologycontrastdetl (bmc_slno, "
                                    sSql = sSql & "                       bdc_radorderno, "
                                    sSql = sSql & "                       scan_no, "
                                    sSql = sSql & "                       rcd_entrydate, "
                                    sSql = sSql & "                       rcc_contrastpdcode,rcc_reaction,us_code) "
                                    sSql = sSql & "     VALUES ('" & .BmcSlno & "', "
                                    sSql = sSql & "             '" & .RadOrderNo & "', "
                                    sSql = sSql & "             " & .ScanNo & ", "
                                    sSql = sSql & "             sysdate, "
                                    sSql = sSql & "             '" & ContrastRow.PdCode & "','" & (ContrastRow.Reaction & "").Replace("'", "''") & "','" & .UsCode & "') "
                                    sSQLCommand.CommandText = sSql
                                    Dim nNum2 As Integer = sSQLCommand.ExecuteNonQuery
                                    ContrastDetl = ContrastDetl + " ,  " + ContrastRow.PdDesc
                                ElseIf ContrastRow.Removed = False Then
                                    sSql = " UPDATE radiologycontrastdetl "
                                    sSql = sSql & "   SET rcd_entrydate =sysdate"
                                    sSql = sSql & "  ,rcc_reaction='" & (ContrastRow.Reaction & "").Replace("'", "''") & "',us_code='" & .UsCode & "' "
                                    sSql = sSql & " WHERE     bmc_slno = '" & .BmcSlno & "' "
                                    sSql = sSql & "       AND scan_no = '" & .ScanNo & "' "
                                    sSql = sSql & "       AND rcc_contrastpdcode = '" & ContrastRow.PdCode & "' "
                                    sSQLCommand.CommandText = sSql
                                    Dim nNum2 As Integer = sSQLCommand.ExecuteNonQuery
                                    ContrastDetl = ContrastDetl + " ,  " + ContrastRow.PdDesc
                                Else
                                    ' Deleted contrast rows are not added to ContrastDetl, so the
                                    ' audit text lists only the rows inserted or updated.
                                    sSql = "   DELETE FROM radiologycontrastdetl"
                                    sSql = sSql & "          WHERE scan_no = " & .ScanNo & " and "
                                    sSql = sSql & "          bmc_slno = '" & .BmcSlno & "' "
                                    sSql = sSql & "       AND rcc_contrastpdcode = '" & ContrastRow.PdCode & "' "
                                    sSQLCommand.CommandText = sSql
                                    Dim nNum2 As Integer = sSQLCommand.ExecuteNonQuery
                                End If
                            Next

                            ' Film rows follow the same insert, update or delete rule as the
                            ' contrast rows above.
                            For Each FilmRow In .ListFilimDTO
                                If FilmRow.Saved = False Then
                                    sSql = "          INSERT INTO radiologyfilmdetl (bmc_slno,"
                                    sSql = sSql & "                                pd_code,"
                                    sSql = sSql & "                                bmc_cnt,"
                                    sSql = sSql & "                                bdc_radorderno,"
                                    sSql = sSql & "                                fl_code,"
                                    sSql = sSql & "                                fln_used,"
                                    sSql = sSql & "                                fln_wasted,"
                                    sSql = sSql & "                                us_code)"
                                    sSql = sSql & "      VALUES ('" & .BmcSlno.Trim & "',"
                                    sSql = sSql & "                             '" & .PdCode.Trim & "',"
                                    sSql = sSql & "                             '" & .BmcCnt.Trim & "',"
                                    sSql = sSql & "                             '" & .RadOrderNo & "',"
                                    sSql = sSql & "                             '" & FilmRow.FlCode & "',"
                                    sSql = sSql & "              " & FilmRow.FilmUsed & ","
                                    sSql = sSql & "              " & FilmRow.FilmWasted & ","
                                    sSql = sSql & "       '" & .UsCode.Trim & "')"
                                    sSQLCommand.CommandText = sSql
                                    Dim nNum2 As Integer = sSQLCommand.ExecuteNonQuery
                                    FilmDetl = FilmDetl + " , " + FilmRow.FlDesc
                                    FilmRow.Saved = True
                                ElseIf FilmRow.Removed = False Then
                                    sSql = " UPDATE radiologyfilmdetl "
                                    sSql = sSql & "   SET fln_used =" & FilmRow.FilmUsed & ""
                                    sSql = sSql & "  ,fln_wasted='" & FilmRow.FilmWasted & "',us_code='" & .UsCode & "' "
                                    sSql = sSql & " WHERE     bmc_slno = '" & .BmcSlno.Trim & "' "
                                    sSql = sSql & "       AND pd_code = '" & .PdCode.Trim & "' "
                                    sSql = sSql & "       AND bmc_cnt = '" & .BmcCnt.Trim & "' "
                                    sSql = sSql & "       AND fl_code = '" & FilmRow.FlCode.Trim & "' "
                                    sSQLCommand.CommandText = sSql
                                    Dim nNum2 As Integer = sSQLCommand.ExecuteNonQuery
                                    FilmDetl = FilmDetl + " , " + FilmRow.FlDesc
                                Else
                                    sSql = "   DELETE FROM radiologyfilmdetl"
                                    sSql = sSql & "          WHERE fl_code = '" & FilmRow.FlCode.Trim & "' and bmc_slno = '" & .BmcSlno.Trim & "'"
                                    sSql = sSql & "       AND pd_code = '" & .PdCode.Trim & "' "
                                    sSql = sSql & "       AND bmc_cnt = '" & .BmcCnt.Trim & "' "
                                    sSQLCommand.CommandText = sSql
                                    Dim nNum2 As Integer = sSQLCommand.ExecuteNonQuery
                                End If
                            Next

                        Finally

                        End Try
                    End If


                    ' This update runs for both new and existing rows, so the row inserted above
                    ' gets its report data here. Its four ? placeholders are filled by position,
                    ' in this order: SCANDATA, IMPRESSION, SRC_REPEATREMARKS, SRC_REMARKS.
                    sSQLCommand.Parameters.Clear()
                    sSql = "                       UPDATE SCANRESULT"
                    sSql = sSql & "      SET SRC_HTMLDATA='Y', "
                    sSql = sSql & "      SCANDATA = ?, "
                    sSql = sSql & "       IMPRESSION = ?,"
                    sSql = sSql & "       SCAN_ENTERED = '" & .RadResultEntered & "' ,"
                    sSql = sSql & "       SCAN_ENTDATE =sysdate ,"
                    ' "P" records the user and time in the SRC_PROVRESULT columns, and "Y" records
                    ' them in the SCAN_CHECK columns. Both reset SRC_PRILIMINARY to N. Any other
                    ' value stores only the flag, plus the preliminary flag and user when
                    ' SRC_PRILIMINARY is "Y".
                    If .RadResultChecked = "P" Then
                        sSql = sSql & "       SCAN_CHECKED ='" & .RadResultChecked & "' ,"
                        sSql = sSql & "       SRC_PROVRESULT_USCODE ='" & .UsCode.Trim & "' ,"
                        sSql = sSql & "       SRD_PROVRESULT_DATE =SYSDATE ,"
                        sSql = sSql & "       SRC_PRILIMINARY ='N' ,"
                    ElseIf .RadResultChecked = "Y" Then
                        sSql = sSql & "       SCAN_CHECKED ='" & .RadResultChecked & "' ,"
                        sSql = sSql & "       SCAN_CHECKUSCODE = '" & .UsCode.Trim & "',"
                        sSql = sSql & "       SCAN_CHECKEDDATE =SYSDATE,"
                        sSql = sSql & "       SRC_PRILIMINARY ='N' ,"
                    Else
                        sSql = sSql & "       SCAN_CHECKED ='" & .RadResultChecked & "' ,"
                        If .SRC_PRILIMINARY = "Y" Then
                            sSql = sSql & "       SRC_PRILIMINARY  ='" & .SRC_PRILIMINARY.Trim & "',"
                            sSql = sSql & "       SRC_PRILIMINARYUSER  ='" & .SRC_PRILIMINARYUSER.Trim & "',"
                        End If

                    End If
                    sSql = sSql & "       SRC_RADDOCODE ='" & .RadDoCode.Trim & "' ,"
                    sSql = sSql & "       SRC_EQCODE ='" & .EqCode.Trim & "' ,"
                    sSql = sSql & "       SRC_RADORDERNO ='" & .RadOrderNo.Trim & "' ,"
                    ' TestRepeatCount is concatenated unquoted, so it is written as a number.
                    sSql = sSql & "       SCN_REPEATCOUNT =" & .TestRepeatCount & " ,"
                    sSql = sSql & "       SRC_REPEATREMARKS =? ,"
                    sSql = sSql & "       SCAN_ENTUSCODE ='" & .UsCode.Trim & "', "
                    If .FormId > 0 Then
                        sSql = sSql & "       FORMID =" & .FormId & " ,"
                    Else
                        sSql = sSql & "       FORMID =" & "'',"

                    End If
                    sSql = sSql & "       SRC_ANDOCODE  ='" & .AnaesDoctor.Trim & "',src_modified='" & .src_modified & "',"
                    ' The linked columns are rewritten on every save. A single-item save therefore
                    ' sets them to empty strings.
                    sSql = sSql & "       src_linkedbmcslno='" & SlinkedBmcSlno & "',src_linkedbmcCnt='" & SlinkedBmcCnt & "',src_linkedpdcode='" & SlinkedPdCode & "', "
                    sSql = sSql & "       SRC_ANAESTHESIA='" & .IsAnaesRequired & "', "
                    sSql = sSql & "      AN_CODE='" & .AnaesCode & "', SRC_REMARKS=? "
                    sSql = sSql & "     WHERE  SCAN_NO=" & .ScanNo & " "
                    sSQLCommand.CommandText = sSql

                    ' The report body is bound as LongVarChar, and the other three values as
                    ' VarChar.
                    Dim par1 As OleDbParameter = New OleDbParameter("?", OleDbType.LongVarChar)
                    par1.Value = .ScanReportData.Trim

                    sSQLCommand.Parameters.Add(par1)
                    Dim par2 As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    par2.Value = .ScanImpression.Trim
                    sSQLCommand.Parameters.Add(par2)
                    Dim par3 As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                    par3.Value = .TestRepeatRemark.Trim
                    sSQLCommand.Parameters.Add(par3)
                    ' This parameter fills SRC_REMARKS because it is added fourth. OleDb ignores
                    ' the parameter name when binding by position.
                    Dim par4 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    par4.Value = .AnaesRemarks
                    sSQLCommand.Parameters.Add(par4)
                    Dim num As Integer = sSQLCommand.ExecuteNonQuery

                    ' No row with this SCAN_NO means nothing was saved, so the whole transaction
                    ' is rolled back.
                    If num <= 0 Then
                        Throw New Exception("Generated Exception:Scanresult data Not Updated in Second Update ")
                    End If
                    sSQLCommand.Parameters.Clear()


                    'update booking status completed
                    DtCheckScanNo.Clear()
                    ' The booking rows for the current item are loaded only to learn whether any
                    ' exist. The table is cleared first so that rows from an earlier item do not
                    ' count.
                    sSql = "select * from RADIOLOGYBOOKING "
                    sSql = sSql & "   WHERE     bmc_slno = '" & strSLinkedBmcslnoToUpdate(i).Trim & "'"
                    sSql = sSql & "         AND pd_code = '" & strBmcslnoToUpdate(i).Trim & "'"
                    sSql = sSql & "         AND bmc_cnt = '" & strBmcCntToUpdate(i).Trim & "'"

                    sSQLCommand.CommandText = sSql
                    Using rd = sSQLCommand.ExecuteReader
                        DtCheckScanNo.Load(rd)
                    End Using

                    ' A booking is optional. When one exists it is marked completed with the
                    ' reporting doctor, and updating none of its rows counts as a failure.
                    If DtCheckScanNo.Rows.Count > 0 Then
                        sSql = "       UPDATE RADIOLOGYBOOKING "
                        sSql = sSql & "     SET BOOK_STATUS = 'C',"
                        sSql = sSql & "         COMPLETED_TIME = SYSDATE,"
                        sSql = sSql & "         DO_CODE = '" & .RadDoCode & "',"
                        sSql = sSql & "         PROC_COMPLETE_REMARKS = 'Completed'"
                        sSql = sSql & "   WHERE     bmc_slno = '" & strSLinkedBmcslnoToUpdate(i).Trim & "'"
                        sSql = sSql & "         AND pd_code = '" & strBmcslnoToUpdate(i).Trim & "'"
                        sSql = sSql & "         AND bmc_cnt = '" & strBmcCntToUpdate(i).Trim & "'"
                        sSQLCommand.CommandText = sSql
                        Dim nNum3 As Integer = sSQLCommand.ExecuteNonQuery
                        If nNum3 <= 0 Then
                            Throw New Exception("Generated Exception:RADIOLOGYBOOKING data Not Updated ")
                        End If
                    End If

                    ' The bill detail row must exist. If no row is updated, the whole save is
                    ' rolled back.
                    sSql = "        UPDATE billdetl "
                    sSql = sSql & "     SET bdc_oncall = '" & .OnCall & "'"
                    sSql = sSql & "   WHERE bmc_slno = '" & strSLinkedBmcslnoToUpdate(i).Trim & "' AND pd_code = '" & strBmcslnoToUpdate(i).Trim & "' AND bmc_cnt = '" & strBmcCntToUpdate(i).Trim & "'"
                    sSQLCommand.CommandText = sSql
                    Dim nNum4 As Integer = sSQLCommand.ExecuteNonQuery
                    If nNum4 <= 0 Then
                        Throw New Exception("Generated Exception:billdetl data Not Updated ")
                    End If
                    ' The doctor list replaces the current item's doctors completely: its rows are
                    ' deleted, then one row is inserted per code.
                    If sAssignedDoctors <> "" Then
                        sSql = "delete from scanresultdoctors where  bmc_slno='" & strSLinkedBmcslnoToUpdate(i) & "'  and bmc_cnt='" & strBmcCntToUpdate(i) & "'  and pd_code='" & strBmcslnoToUpdate(i) & "' "
                        sSQLCommand.CommandText = sSql
                        sSQLCommand.ExecuteNonQuery()
                        Dim strassignedDoctorCode() As String
                        strassignedDoctorCode = sAssignedDoctors.Replace("'", "''").Split(",")
                        Dim j = 0
                        For j = 0 To strassignedDoctorCode.Length - 1
                            Dim docSlNo As Object
                            ' The serial is the highest SDN_SLNO within the whole bill serial,
                            ' plus one. It is read again before each insert, so codes get
                            ' consecutive numbers. For example, a maximum of 3 with two codes
                            ' gives 4 and 5. The entering user comes from the web session.
                            sSql = "SELECT NVL(MAX(SDN_SLNO), 0)+1  MaxASN_SLNO  FROM scanresultdoctors where bmc_slno='" & strSLinkedBmcslnoToUpdate(i) & "'"
                            sSQLCommand.CommandText = sSql
                            docSlNo = sSQLCommand.ExecuteScalar
                            sSql = " insert into scanresultdoctors (SDN_SLNO, BMC_SLNO, BMC_CNT, PD_CODE, DO_CODE, US_CODE, SDD_ENTDATE) values("
                            sSql = sSql + "'" & docSlNo & "','" & strSLinkedBmcslnoToUpdate(i) & "','" & strBmcCntToUpdate(i) & "','" & strBmcslnoToUpdate(i) & "','" & strassignedDoctorCode(j) & "','" & Web.HttpContext.Current.Session("UserCode") & "',sysdate)   "
                            sSQLCommand.CommandText = sSql
                            sSQLCommand.ExecuteNonQuery()
                        Next
                    End If
                    ' Environment.UserName is the operating-system account of the running process.
                    ' It is stored as apc_osuser next to the host name.
                    Dim strWorkstation As String
                    strWorkstation = Environment.UserName
                    ' One audit row is written per item. It holds the scan number and the contrast
                    ' and film descriptions collected so far, and a zero row count rolls back the
                    ' save.
                    sSql = "               INSERT INTO APPLOG (APC_MODULE,"
                    sSql = sSql & "                     apd_date,"
                    sSql = sSql & "                     APC_DOCNO,"
                    sSql = sSql & "                     APD_DOCDATE,"
                    sSql = sSql & "                     APC_TYPE,"
                    sSql = sSql & "                     APC_BEFORE,"
                    sSql = sSql & "                     APC_ACTION,"
                    sSql = sSql & "                     APC_AFTER,"
                    sSql = sSql & "                     PT_NO,"
                    sSql = sSql & "                     US_CODE,"
                    sSql = sSql & "                     APC_REASON,"
                    sSql = sSql & "                     CREATED_US_CODE,"
                    sSql = sSql & "                     apc_mhcode,"
                    sSql = sSql & "                     apc_machine,"
                    sSql = sSql & "                     apc_osuser,"
                    sSql = sSql & "                     apc_modulefrom)"
                    sSql = sSql & "      VALUES ('RD',"
                    sSql = sSql & "                sysdate,"
                    sSql = sSql & "                 '" & .BmcNo & "',"
                    ' BillDate is formatted with the invariant culture in a 12-hour pattern that
                    ' matches the TO_DATE mask, so the server's culture does not affect how the
                    ' date is read.
                    sSql = sSql & "                TO_DATE ('" & .BillDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy HH:MI:SS AM'),"
                    sSql = sSql & "                 'MODIFY RESULT',"
                    sSql = sSql & "                 'Scan No : " & .ScanNo & " ',"
                    sSql = sSql & "                 'M',"
                    sSql = sSql & "                 'scan no " & .ScanNo & " , Contrast Details : " & ContrastDetl.Trim & ",film Details :" & FilmDetl.Trim & "',"
                    sSql = sSql & "                 '" & .PtNo.Trim & "',"
                    sSql = sSql & "                 '" & .UsCode.Trim & "',"
                    sSql = sSql & "                 'Result Entry',"
                    sSql = sSql & "                 '" & .PrevUser.Trim & "',"
                    sSql = sSql & "                 '" & .Mh_Code.Trim & "',"
                    sSql = sSql & "                 '" & System.Net.Dns.GetHostName() & "',"
                    sSql = sSql & "                 '" & strWorkstation.Trim & "',"
                    sSql = sSql & "         'RadiologyManagementWEB')"
                    sSQLCommand.CommandText = sSql

                    Dim Num5 As Integer = sSQLCommand.ExecuteNonQuery
                    If Num5 <= 0 Then
                        Throw New Exception("Generated Exception:APPLOG data Not Inserted ")
                    End If
                    ' Medication rows follow the same Saved and Removed rules. They are processed
                    ' on every pass of the outer loop.
                    If .ListMedDTO.Count > 0 Then
                        Try
                            For Each dto In .ListMedDTO
                                With dto
                                    If dto.Saved = False Then
                                        sSql = ""
                                        ' The same lock-then-MAX+1 method numbers medication rows
                                        ' across the whole table. The new number is stored back on
                                        ' the DTO so a later save can update or delete that row.
                                        sSql = " LOCK TABLE RADIOLOGY_MEDICATION IN EXCLUSIVE MODE"
                                        sSQLCommand.CommandText = sSql
                                        sSQLCommand.ExecuteNonQuery()
                                        sSql = " SELECT NVL(MAX(RMN_SLNO),0) + 1  FROM RADIOLOGY_MEDICATION"
                                        sSQLCommand.CommandText = sSql
                                        .Slno = sSQLCommand.ExecuteScalar
                                        sSql = ""
                                        sSql = " INSERT INTO RADIOLOGY_MEDICATION ( "
                                        sSql = sSql & " RMN_SLNO,BMC_SLNO,IT_CODE,RMC_REMARKS,RMC_MEDGIVEN, "
                                        sSql = sSql & " RMC_USERCODE,RMD_MEDGIVENTIME) "
                                        sSql = sSql & " VALUES ( "
                                        sSql = sSql & " " & .Slno & ",'" & .BmcSlno & "','" & .ItemCode & "',?, "
                                        sSql = sSql & " '" & .IsMedgiven & "','" & dto.UserCode & "',SYSDATE )"
                                        sSQLCommand.CommandText = sSql
                                        ' Clearing the parameters ensures the remarks value is the
                                        ' only one bound to this statement's single ? placeholder.
                                        sSQLCommand.Parameters.Clear()
                                        Dim par11 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                                        par11.Value = .Remarks
                                        sSQLCommand.Parameters.Add(par11)
                                        Dim num6 As Integer = sSQLCommand.ExecuteNonQuery
                                        dto.Saved = True
                                    ElseIf dto.Removed = False Then
                                        sSql = ""
                                        sSql = " UPDATE  RADIOLOGY_MEDICATION SET  "
                                        sSql = sSql & " RMC_REMARKS=?,RMC_MEDGIVEN='" & .IsMedgiven & "', "
                                        sSql = sSql & " RMC_USERCODE='" & dto.UserCode & "',RMD_MEDGIVENTIME=SYSDATE "
                                        sSql = sSql & " WHERE  RMN_SLNO=" & .Slno & " AND BMC_SLNO='" & .BmcSlno & "' "
                                        sSQLCommand.CommandText = sSql
                                        sSQLCommand.Parameters.Clear()
                                        Dim par11 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                                        par11.Value = .Remarks
                                        sSQLCommand.Parameters.Add(par11)
                                        Dim num6 As Integer = sSQLCommand.ExecuteNonQuery
                                    Else
                                        sSql = ""
                                        sSql = " DELETE FROM RADIOLOGY_MEDICATION "
                                        sSql = sSql & " WHERE  RMN_SLNO=" & .Slno & " AND BMC_SLNO='" & .BmcSlno & "' "
                                        sSQLCommand.CommandText = sSql
                                        Dim num6 As Integer = sSQLCommand.ExecuteNonQuery
                                    End If
                                End With

                            Next
                        Finally

                        End Try
                    End If

                    ' Attachments for this patient and item are pointed at the scan number.
                    ' Updating no rows here is not treated as an error.
                    sSql = "UPDATE  RADIOLOGYATTACHMENTS  SET SCAN_NO=" & .ScanNo & ""
                    sSql = sSql & "WHERE PT_NO='" & .PtNo & "' AND BMC_SLNO='" & strSLinkedBmcslnoToUpdate(i) & "' AND PD_CODE='" & strBmcslnoToUpdate(i) & "'"
                    sSQLCommand.CommandText = sSql
                    sSQLCommand.ExecuteNonQuery()
                End With
            Next

            ' The commit happens only after every item succeeds, and it releases the table locks
            ' taken above.
            sSQLTrans.Commit()
            oSQLConnection.Close()

            Return RadResultEntryDTo

        Catch ex As Exception

            ' The rollback undoes every item and releases the locks. Changes already made to the
            ' DTO in memory, such as ScanNo, Saved flags and medication Slno values, are not
            ' reverted. The log entry holds the method name, the message and the request URL.
            sSQLTrans.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The command and connection are disposed on both the success and the failure path.
            sSQLCommand.Dispose()
            oSQLConnection.Dispose()
        End Try

    End Function

#End Region

End Class
