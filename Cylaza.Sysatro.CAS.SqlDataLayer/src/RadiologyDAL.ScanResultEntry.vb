' Saves and reads radiology scan results over OleDb against an Oracle database, with each method
' opening its own connection from AppSettings and logging failures through SaveTextToFile.
' SaveScanResultEntry runs every write for one result inside a single transaction. It finds the
' scan number for the bmc_slno/pd_code/bmc_cnt key and inserts a scanresult row only when there is
' none. In both cases it then runs the same two updates and replaces the scanresultdoctors rows,
' returning "Y" after commit or "N" after rollback. GetScanResultDoctors reads back the doctor
' rows that save writes, GetResultEntryDetailsForLinking reads pdc_desc rows, and both return
' Nothing instead of throwing when a query fails.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RadiologyDAL


    ''' <summary>
    ''' Every command here binds "?" placeholders by position, so the order of the Parameters.Add
    ''' calls must match the order of the placeholders in the SQL text, and Parameters.Clear must
    ''' run before cmd is reused for the next statement. sAssignedDoctors is a comma-separated list
    ''' of doctor codes; Nothing or "" leaves scanresultdoctors untouched, because VB compares
    ''' Nothing as equal to "". The connection is opened and the transaction begun before Try, so a
    ''' failure there reaches the caller as an exception rather than as "N".
    ''' </summary>
    Public Function SaveScanResultEntry(ByVal _RadDTO As RadiologyResultMainDTO, ByVal sAssignedDoctors As String) As String
        Dim _AppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim transaction As OleDbTransaction
        Dim sSql As String = "", sResult As String
        Dim dt As New DataTable, strScanno As String = ""
        sResult = ""
        connection.ConnectionString = _AppSettings.GetConnectionString()
        connection.Open()
        cmd.Connection = connection
        ' Every command below shares this transaction, so the insert, both updates and the doctor
        ' rows commit or roll back together.
        transaction = connection.BeginTransaction()
        cmd.Transaction = transaction

        Try

            Dim i As Integer
            Dim varver As Double
            With _RadDTO
                'tblScanresult
                sSql = "Select nvl(scan_no,0) From scanresult " &
                       "Where   bmc_slno=? and pd_code=? and bmc_cnt=?"
                cmd.CommandText = sSql
                ' Nothing values are bound as empty strings so the lookup still runs; Oracle
                ' treats '' as NULL, so such a key matches no row.
                cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                cmd.Parameters.AddWithValue("?", If(.PdCode, ""))
                cmd.Parameters.AddWithValue("?", If(.BmcCnt, ""))
                ' Val turns the scalar into a number, and only a nonzero result overwrites
                ' .ScanNo. Otherwise the ScanNo the caller already put on the DTO decides the
                ' branch below, so a caller-supplied nonzero ScanNo goes down the update path.
                varver = Val(cmd.ExecuteScalar)
                If varver <> 0 Then .ScanNo = varver

                cmd.Parameters.Clear()
                ' A ScanNo still at 0 means there is no row yet: allocate a number and insert. Any
                ' other value only updates the existing row.
                If .ScanNo = 0 Then
                    ' The exclusive table lock is held until commit or rollback, so no other
                    ' session can insert between reading MAX(scan_no) and inserting MAX+1 below.
                    sSql = "LOCK TABLE scanresult IN EXCLUSIVE MODE"
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                    ' Example: if the highest scan_no is 41, the new row gets 42; on an empty
                    ' table NVL gives 0, so the first number is 1.
                    sSql = "SELECT NVL(MAX(scan_no), 0)+1  MaxSlNo  FROM scanresult"
                    cmd.CommandText = sSql

                    Dim objScanNo = cmd.ExecuteScalar
                    ' The number is stored on the DTO, so the caller sees it afterwards. It is
                    ' also written literally into the INSERT and into the WHERE SCAN_NO clause of
                    ' the second update.
                    .ScanNo = objScanNo
                    cmd.Parameters.Clear()

                    ' The INSERT mixes literals (scan number, sysdate, the three age parts,
                    ' FORMID) with 14 positional placeholders. The 14 parameter additions below
                    ' follow the same column order and must stay aligned with it.
                    sSql = "                       INSERT INTO scanresult (SCAN_NO,"
                    sSql &= "                           PT_NO,"
                    sSql &= "                           SCAN_DATE,"
                    sSql &= "                           REFDO_CODE,"
                    sSql &= "                           PTC_PTNAME,"
                    sSql &= "                           SA_CODE,"
                    sSql &= "                           PTC_SEX,"
                    sSql &= "                           PTN_YEARAGE,"
                    sSql &= "                           PTN_MONTHAGE,"
                    sSql &= "                           PTN_DAYAGE,"
                    sSql &= "                           FORMID,"
                    sSql &= "                           bmc_slno,"
                    sSql &= "                           pd_code,"
                    sSql &= "                           bmc_cnt,"
                    sSql &= "                           ip_no,"
                    sSql &= "                           US_CODE,"
                    sSql &= "                           SCAN_ENTERED,"
                    sSql &= "                           ou_code,"
                    sSql &= "                           src_mhcode,SRC_RADORDERNO)"
                    sSql &= "        VALUES (" & .ScanNo & ","
                    sSql &= "                ?,"
                    sSql &= "                sysdate,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                " & .YearAge & ","
                    sSql &= "                " & .monthAge & ","
                    sSql &= "                " & .DayAge & ","
                    ' A FormId of 0 or less inserts '', which Oracle stores as NULL.
                    If .FormId > 0 Then
                        sSql &= "                " & .FormId & ","
                    Else
                        sSql &= "                '',"
                    End If
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,"
                    sSql &= "                       ?,?)"

                    cmd.CommandText = sSql
                    cmd.Parameters.AddWithValue("?", If(.PtNo, ""))
                    ' Trim on a field that is Nothing throws, and the Catch then rolls back and
                    ' returns "N". Fields wrapped in If(x, "") are bound as empty strings instead.
                    cmd.Parameters.AddWithValue("?", .RefDocCode.Trim)
                    ' The patient name is bound with an explicit VarChar type rather than the type
                    ' AddWithValue would infer.
                    Dim oP_ptc_ptname As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)

                    oP_ptc_ptname.Value = .Ptcname.Trim
                    cmd.Parameters.Add(oP_ptc_ptname)
                    cmd.Parameters.AddWithValue("?", .SaCode.Trim)
                    cmd.Parameters.AddWithValue("?", .Sex.ToString)
                    cmd.Parameters.AddWithValue("?", .BmcSlno.Trim)
                    cmd.Parameters.AddWithValue("?", .PdCode.Trim)
                    cmd.Parameters.AddWithValue("?", .BmcCnt.Trim)
                    cmd.Parameters.AddWithValue("?", If(.IPNo, ""))
                    cmd.Parameters.AddWithValue("?", .UsCode.Trim)
                    cmd.Parameters.AddWithValue("?", .RadResultEntered.ToString)
                    cmd.Parameters.AddWithValue("?", If(.RadOuCode, ""))
                    cmd.Parameters.AddWithValue("?", If(.Mh_Code, ""))
                    cmd.Parameters.AddWithValue("?", .RadOrderNo.Trim)

                    i = cmd.ExecuteNonQuery()


                    ' ExecuteNonQuery returns the number of rows affected. Zero means nothing was
                    ' written, so throwing here sends control to the rollback path.
                    If i <= 0 Then
                        Throw New Exception("Generated Exception:Scanresult data Not Inserted ")
                    End If
                    cmd.Parameters.Clear()

                    Dim oPScanData As OleDbParameter
                    ' SCANDATA is written in its own statement and bound as LongVarChar for long
                    ' report text. It matches on bmc_slno, bmc_cnt and pd_code, in that parameter
                    ' order, so every row with that key receives the data.
                    sSql = "                       UPDATE SCANRESULT"
                    sSql &= "      SET SCANDATA = ? "
                    sSql &= "     WHERE  bmc_slno=? and bmc_cnt=? and pd_code=? "
                    cmd.CommandText = sSql

                    oPScanData = New OleDbParameter("?", OleDbType.LongVarChar)
                    oPScanData.Value = .ScanReportData.Trim
                    cmd.Parameters.Add(oPScanData)
                    cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                    cmd.Parameters.AddWithValue("?", If(.BmcCnt, ""))
                    cmd.Parameters.AddWithValue("?", If(.PdCode, ""))

                    i = cmd.ExecuteNonQuery()
                    If i <= 0 Then
                        Throw New Exception("Generated Exception:Scanresult data Not Updated in First Update")
                    End If
                    cmd.Parameters.Clear()

                    i = 0
                    ' This statement builds its SET list piece by piece. Each clause that has a
                    ' placeholder gets its parameter added in the same step, which keeps the count
                    ' aligned. Every clause ends with a comma except SRC_ANDOCODE, which comes
                    ' just before WHERE.
                    sSql = "                       UPDATE SCANRESULT"
                    sSql &= "      SET SRC_HTMLDATA='Y', "
                    sSql &= "       IMPRESSION = ? ,"
                    sSql &= "       SCAN_ENTERED = ? ,"
                    sSql &= "       SCAN_ENTDATE =sysdate ,"

                    Dim oPScanImpression As OleDbParameter
                    Dim oPRepeatRemark As OleDbParameter

                    oPScanImpression = New OleDbParameter("?", OleDbType.VarChar)
                    oPScanImpression.Value = .ScanImpression.Trim
                    cmd.Parameters.Add(oPScanImpression)
                    cmd.Parameters.AddWithValue("?", .RadResultEntered.ToString)
                    ' For status "P", the provisional user and date are recorded and
                    ' SRC_PRILIMINARY is reset to 'N'. For "Y", the checking user and date are
                    ' recorded and SRC_PRILIMINARY is also reset. Any other value is bound as is
                    ' to SCAN_CHECKED, and the SRC_PRILIMINARY columns change only when the DTO's
                    ' SRC_PRILIMINARY is "Y"; otherwise they keep their stored values.
                    If .RadResultChecked = "P" Then 'if provisional result is checked
                        sSql &= "       SCAN_CHECKED ='" & .RadResultChecked & "' ,"
                        sSql &= "       SRC_PROVRESULT_USCODE =? ,"
                        cmd.Parameters.AddWithValue("?", .UsCode.Trim)
                        sSql &= "       SRD_PROVRESULT_DATE =SYSDATE ,"
                        sSql &= "       SRC_PRILIMINARY ='N' ,"
                    ElseIf .RadResultChecked = "Y" Then
                        sSql &= "       SCAN_CHECKED ='" & .RadResultChecked & "' ,"
                        sSql &= "       SCAN_CHECKUSCODE = ?,"
                        cmd.Parameters.AddWithValue("?", .UsCode.Trim)
                        sSql &= "       SCAN_CHECKEDDATE =SYSDATE,"
                        sSql &= "       SRC_PRILIMINARY ='N' ,"
                    Else
                        sSql &= "       SCAN_CHECKED =? ,"
                        cmd.Parameters.AddWithValue("?", .RadResultChecked.ToString)
                        If (.SRC_PRILIMINARY = "Y") Then
                            sSql &= "       SRC_PRILIMINARY  ='" & .SRC_PRILIMINARY.Trim & "',"
                            sSql &= "       SRC_PRILIMINARYUSER  =?,"
                            cmd.Parameters.AddWithValue("?", .SRC_PRILIMINARYUSER.Trim)
                        End If
                    End If

                    sSql &= "       SRC_RADDOCODE =? ,"
                    sSql &= "       SRC_EQCODE =? ,"
                    sSql &= "       SRC_RADORDERNO =? ,"
                    ' TestRepeatCount is written as a literal number, so it adds no parameter to
                    ' the positional list.
                    sSql &= "       SCN_REPEATCOUNT =" & .TestRepeatCount & " ,"
                    sSql &= "       SRC_REPEATREMARKS =? ,"
                    sSql &= "       SCAN_ENTUSCODE =?, "
                    cmd.Parameters.AddWithValue("?", .RadDoCode.Trim)
                    cmd.Parameters.AddWithValue("?", .EqCode.Trim)
                    cmd.Parameters.AddWithValue("?", .RadOrderNo.Trim)

                    oPRepeatRemark = New OleDbParameter("?", OleDbType.VarChar)
                    oPRepeatRemark.Value = .TestRepeatRemark.Trim
                    cmd.Parameters.Add(oPRepeatRemark)
                    cmd.Parameters.AddWithValue("?", .UsCode.Trim)


                    ' As in the INSERT, a FormId of 0 or less sets FORMID to '', which Oracle
                    ' stores as NULL.
                    If .FormId > 0 Then
                        sSql &= "       FORMID =" & .FormId & " ,"
                    Else
                        sSql &= "       FORMID ='',"
                    End If
                    sSql &= "       SRC_ANDOCODE  =?"
                    cmd.Parameters.AddWithValue("?", .AnaesDoctor.Trim)
                    ' This update matches on SCAN_NO, unlike the SCANDATA update, which matches on
                    ' the three-part key.
                    sSql &= "     WHERE  SCAN_NO=" & .ScanNo & " "

                    cmd.CommandText = sSql

                    i = cmd.ExecuteNonQuery()
                    If (i <= 0) Then
                        Throw New Exception("Generated Exception:Scanresult data Not Updated in Second Update ")
                    End If
                    cmd.Parameters.Clear()

                    ' Existing doctor rows for the key are deleted first, so the list passed in
                    ' fully replaces them. The list is split on commas without trimming, so "D1,
                    ' D2" stores " D2" and "D1,,D2" inserts an empty DO_CODE.
                    If sAssignedDoctors <> "" Then
                        sSql = "delete from scanresultdoctors where  bmc_slno=?  and bmc_cnt=?  and pd_code=? "
                        cmd.CommandText = sSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                        cmd.Parameters.AddWithValue("?", If(.BmcCnt, ""))
                        cmd.Parameters.AddWithValue("?", If(.PdCode, ""))
                        cmd.ExecuteNonQuery()
                        Dim docArray() As String
                        Dim c As Integer
                        docArray = sAssignedDoctors.Split(",")
                        For c = 0 To docArray.Length - 1
                            ' The serial number is re-read on every pass so that it counts the row
                            ' just inserted. In this branch the MAX covers only rows with the same
                            ' bmc_slno. Example: if other rows for that bmc_slno hold 1 and 2, two
                            ' doctors get 3 and 4; if none remain, they get 1 and 2.
                            sSql = "SELECT NVL(MAX(SDN_SLNO), 0)+1  MaxASN_SLNO  FROM scanresultdoctors where bmc_slno=?"
                            cmd.CommandText = sSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                            Dim objAnaesDocSno = cmd.ExecuteScalar()

                            sSql = " insert into scanresultdoctors (SDN_SLNO, BMC_SLNO, BMC_CNT, PD_CODE, DO_CODE, US_CODE, SDD_ENTDATE) values("
                            ' The serial number goes in as a quoted literal, not as a parameter,
                            ' so only the five "?" that follow are bound.
                            sSql = sSql & "'" & objAnaesDocSno & "',?,?,?,?,?,sysdate)   "
                            cmd.CommandText = sSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                            cmd.Parameters.AddWithValue("?", If(.BmcCnt, ""))
                            cmd.Parameters.AddWithValue("?", If(.PdCode, ""))
                            cmd.Parameters.AddWithValue("?", docArray(c))
                            ' US_CODE comes from the session's UserCode, not from the DTO, so a
                            ' current HTTP context is required. Prefixing "" turns a missing
                            ' session value into an empty string.
                            cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("UserCode"))
                            cmd.ExecuteNonQuery()

                        Next
                    End If
                Else
                    ' Existing row: nothing is inserted, and the same SCANDATA update and second
                    ' update as for a new row run against the stored scan number.
                    cmd.Parameters.Clear()

                    Dim oPScanData As OleDbParameter
                    sSql = "                       UPDATE SCANRESULT"
                    sSql &= "      SET SCANDATA = ? "
                    sSql &= "     WHERE  bmc_slno=? and bmc_cnt=? and pd_code=? "
                    cmd.CommandText = sSql

                    oPScanData = New OleDbParameter("?", OleDbType.LongVarChar)
                    oPScanData.Value = .ScanReportData.Trim

                    cmd.Parameters.Add(oPScanData)
                    cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                    cmd.Parameters.AddWithValue("?", If(.BmcCnt, ""))
                    cmd.Parameters.AddWithValue("?", If(.PdCode, ""))

                    i = cmd.ExecuteNonQuery()
                    If i <= 0 Then
                        Throw New Exception("Generated Exception:Scanresult data Not Updated in First Update")

                    End If
                    cmd.Parameters.Clear()

                    i = 0
                    ' The SET list is built exactly as in the new-row branch. Any change to
                    ' columns or parameter order has to be made in both copies.
                    sSql = "                       UPDATE SCANRESULT"
                    sSql &= "      SET SRC_HTMLDATA='Y', "
                    sSql &= "       IMPRESSION = ? ,"
                    sSql &= "       SCAN_ENTERED = ? ,"
                    sSql &= "       SCAN_ENTDATE =sysdate ,"

                    Dim oPScanImpression As OleDbParameter
                    Dim oPRepeatRemark As OleDbParameter

                    oPScanImpression = New OleDbParameter("?", OleDbType.VarChar)
                    oPScanImpression.Value = .ScanImpression.Trim
                    cmd.Parameters.Add(oPScanImpression)
                    cmd.Parameters.AddWithValue("?", .RadResultEntered.ToString)
                    If .RadResultChecked = "P" Then 'if provisional result is checked
                        sSql &= "       SCAN_CHECKED ='" & .RadResultChecked & "' ,"
                        sSql &= "       SRC_PROVRESULT_USCODE =? ,"
                        cmd.Parameters.AddWithValue("?", .UsCode.Trim)
                        sSql &= "       SRD_PROVRESULT_DATE =SYSDATE ,"
                        sSql &= "       SRC_PRILIMINARY ='N' ,"
                    ElseIf .RadResultChecked = "Y" Then
                        sSql &= "       SCAN_CHECKED ='" & .RadResultChecked & "' ,"
                        sSql &= "       SCAN_CHECKUSCODE = ?,"
                        cmd.Parameters.AddWithValue("?", .UsCode.Trim)
                        sSql &= "       SCAN_CHECKEDDATE =SYSDATE,"
                        sSql &= "       SRC_PRILIMINARY ='N' ,"
                    Else
                        sSql &= "       SCAN_CHECKED =? ,"
                        cmd.Parameters.AddWithValue("?", .RadResultChecked.ToString)
                        If (.SRC_PRILIMINARY = "Y") Then
                            sSql &= "       SRC_PRILIMINARY  ='" & .SRC_PRILIMINARY.Trim & "',"
                            sSql &= "       SRC_PRILIMINARYUSER  =?,"
                            cmd.Parameters.AddWithValue("?", .SRC_PRILIMINARYUSER.Trim)
                        End If
                    End If

                    sSql &= "       SRC_RADDOCODE =? ,"
                    sSql &= "       SRC_EQCODE =? ,"
                    sSql &= "       SRC_RADORDERNO =? ,"
                    sSql &= "       SCN_REPEATCOUNT =" & .TestRepeatCount & " ,"
                    sSql &= "       SRC_REPEATREMARKS =? ,"
                    sSql &= "       SCAN_ENTUSCODE =?, "
                    cmd.Parameters.AddWithValue("?", .RadDoCode.Trim)
                    cmd.Parameters.AddWithValue("?", .EqCode.Trim)
                    cmd.Parameters.AddWithValue("?", .RadOrderNo.Trim)

                    oPRepeatRemark = New OleDbParameter("?", OleDbType.VarChar)
                    oPRepeatRemark.Value = .TestRepeatRemark.Trim
                    cmd.Parameters.Add(oPRepeatRemark)
                    cmd.Parameters.AddWithValue("?", .UsCode.Trim)


                    If .FormId > 0 Then
                        sSql &= "       FORMID =" & .FormId & " ,"
                    Else
                        sSql &= "       FORMID ='',"
                    End If
                    sSql &= "       SRC_ANDOCODE  =?"
                    cmd.Parameters.AddWithValue("?", .AnaesDoctor.Trim)
                    sSql &= "     WHERE  SCAN_NO=" & .ScanNo & " "

                    cmd.CommandText = sSql

                    i = cmd.ExecuteNonQuery()
                    If i <= 0 Then
                        Throw New Exception("Generated Exception:Scanresult data Not Updated in Second Update ")
                    End If


                    ' Replaces the doctor rows just as the new-row branch does, except for how the
                    ' serial number is computed.
                    If sAssignedDoctors <> "" Then
                        sSql = "delete from scanresultdoctors where  bmc_slno=?  and bmc_cnt=?  and pd_code=? "
                        cmd.CommandText = sSql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                        cmd.Parameters.AddWithValue("?", If(.BmcCnt, ""))
                        cmd.Parameters.AddWithValue("?", If(.PdCode, ""))
                        cmd.ExecuteNonQuery()
                        Dim docArray() As String
                        Dim c As Integer
                        docArray = sAssignedDoctors.Split(",")
                        For c = 0 To docArray.Length - 1
                            ' Unlike the new-row branch, this MAX covers the whole
                            ' scanresultdoctors table, so serial numbers continue from the highest
                            ' value anywhere in it.
                            sSql = "SELECT NVL(MAX(SDN_SLNO), 0)+1  MaxASN_SLNO  FROM scanresultdoctors"
                            cmd.CommandText = sSql
                            cmd.Parameters.Clear()
                            Dim objAnaesDocSno = cmd.ExecuteScalar()

                            sSql = " insert into scanresultdoctors (SDN_SLNO, BMC_SLNO, BMC_CNT, PD_CODE, DO_CODE, US_CODE, SDD_ENTDATE) values("
                            sSql = sSql & "'" & objAnaesDocSno & "',?,?,?,?,?,sysdate)   "
                            cmd.CommandText = sSql
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                            cmd.Parameters.AddWithValue("?", If(.BmcCnt, ""))
                            cmd.Parameters.AddWithValue("?", If(.PdCode, ""))
                            cmd.Parameters.AddWithValue("?", docArray(c))
                            cmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("UserCode"))
                            cmd.ExecuteNonQuery()

                        Next
                    End If

                    cmd.Parameters.Clear()
                End If
            End With

            ' Commit runs only after every statement has succeeded, and it releases the exclusive
            ' lock taken for a new row.
            transaction.Commit()
            connection.Close()
            Return "Y"

        Catch ex As Exception
            ' Any failure inside Try, including the row-count checks, rolls back every write and
            ' the table lock. The message, exception and request URL are logged, and "N" is
            ' returned rather than the exception being rethrown.
            transaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "N"
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the doctors stored for one bmc_slno, bmc_cnt and pd_code, with a display name built
    ''' from the salutation alias and doctor name, ordered by do_rank descending. A non-empty docode
    ''' narrows the result to that single doctor.
    ''' </summary>
    Public Function GetScanResultDoctors(ByVal bmcslno As String, ByVal bmcCnt As String, ByVal pdcode As String, ByVal docode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim reader As OleDbDataReader
        Dim strSql As String = ""
        Dim strAvailcount As String = ""
        Try
            connection.ConnectionString = _AppSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            ' The (+) makes salutation an outer join, so doctors without a matching sa_code still
            ' appear. Oracle's || treats the NULL alias as empty, which leaves a leading space in
            ' DOC_NAME.
            strSql = strSql & " select scanresultdoctors.do_code,sac_alias || ' ' || DOC_NAME DOC_NAME,DOC_QUAL from scanresultdoctors,doctor,salutation "
            strSql = strSql & " where scanresultdoctors.do_code=doctor.do_code and doctor.sa_code=salutation.sa_code(+) and "
            ' Each IN (?) binds a single value and so acts as an equality test. A comma-joined
            ' string is compared as one value, not as a list.
            strSql = strSql & " bmc_slno in (?) and bmc_cnt in (?) and pd_code in (?) "
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            cmd.Parameters.AddWithValue("?", If(bmcCnt, ""))
            cmd.Parameters.AddWithValue("?", If(pdcode, ""))
            ' The optional parameter is added after the three key parameters, matching where its
            ' placeholder sits in the text.
            If docode <> "" Then
                strSql = strSql & " and scanresultdoctors.do_code=? "
                cmd.Parameters.AddWithValue("?", docode)
            End If
            strSql = strSql & " order by doctor.do_rank desc "
            cmd.CommandText = strSql
            reader = cmd.ExecuteReader()
            Using reader
                ' Load reads the whole reader into dt before the Using block closes it.
                dt.Load(reader)
            End Using
            connection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure, so they must check for it
            ' before using the result.
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the pdc_desc values from prodescription for the given pdCode, sorted by description.
    ''' On failure it logs and returns Nothing.
    ''' </summary>
    Public Function GetResultEntryDetailsForLinking(ByVal ptno As String, ByVal Ou_Code As String, ByVal FrmDate As Date, ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal pdCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable, strSql As String = ""

        Try
            connection.ConnectionString = _AppSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection

            strSql = "select pdc_desc from prodescription where pd_code in (?)" & " order by pdc_desc"

            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(pdCode, ""))
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            connection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' On success this Close follows the one in Try; closing an OleDbConnection that is
            ' already closed has no effect.
            connection.Close()
            cmd.Dispose()
            connection.Dispose()
            _AppSettings = Nothing
        End Try
    End Function
End Class
