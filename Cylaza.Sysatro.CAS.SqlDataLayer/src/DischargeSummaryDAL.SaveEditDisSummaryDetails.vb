' Saves a hospital discharge summary for one admission inside a single OleDb transaction against
' an Oracle schema, either creating a new summary or editing an existing one. Admission and
' discharge dates come from GetIPadmissDischarge, and the session supplies the user and unit
' codes. Items are stored in one of two layouts: as rows of dischargesummaryhtml when NewMode is
' "Y", or as named columns of the dischargesummary row. The DSC_ENTMODE flag ('N' or 'O') written
' at creation decides which edit statements later match the header row. SummaryColumnName checks
' every item-supplied column name before it is spliced into SQL.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DischargeSummaryDAL

    ''' <summary>
    ''' Summary :This method is used to Save the Discharge Summary Details
    ''' </summary>

    Public Function SaveEditDisSummaryDetails(ByVal _dischargeListDto As List(Of DischargeSummaryTransDto), ByVal ip_no As String ,ByVal do_code As String, Optional ByVal Mode As String = "",Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String="",Optional ByVal Dsslno As Long = 0, Optional ByVal NewMode As String = "") As Boolean
        ' Mode picks the path: an empty Mode creates a summary with a fresh DS_SLNO, and any other
        ' Mode edits the summary identified by Dsslno. NewMode "Y" then chooses per-item detail
        ' rows over per-item header columns. Every write shares one transaction, so the result is
        ' True only if all statements succeed. Any exception rolls back everything, is logged, and
        ' returns False.
        Dim ClsAppSett As New AppSettings
        Dim conn As New OleDbConnection
        Dim slno As Long
        Dim cmd As New OleDbCommand
        Dim Trans As OleDbTransaction
        Dim sSql As String
        Dim admdt As Date
        Dim dsdt As Date
        Dim disdt As Date
        Dim Result As Boolean
        sSql = ""
        Dim IpDet As New DataTable
        Dim IpDschk As New DataTable
        Dim da As New OleDbDataAdapter
        Dim dtFormDet As New DataTable("dtFormDet")
        Dim dtCheckDet As New DataTable
        Dim datas As DischargeSummaryTransDto
        Dim dr As DataRow
        Dim dr1 As OleDbDataReader
        Dim dr21 As DischargeSummaryTransDto
        Dim dr2 As DataRow
        Dim dr22 As OleDbDataReader
        Dim dr31 As DischargeSummaryTransDto
        Dim dr3 As DataRow
        Dim dr32 As OleDbDataReader
        Dim dr4 As DischargeSummaryTransDto
        Try
            ' The connection is opened before BeginTransaction, so a failure here leaves Trans as
            ' Nothing, and the Catch block checks for that before rolling back.
            conn.ConnectionString = ClsAppSett.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' sClinicalUser is prefixed to the dischargesummary and dischargesummaryhtml table
            ' names only; ipadmiss below is referenced without it.
            sClinicalUser = ClsAppSett.GetClinicalUser

            Trans = conn.BeginTransaction
            cmd.Transaction = Trans

            ' The lookup must be made before any insert, because its first row supplies ip_no,
            ' PT_NO and BD_CODE for the new records, not just the dates.
            IpDet = GetIPadmissDischarge(ip_no)
            ' disdt falls back to the current time and is replaced only when the admission row has
            ' both a non-null IPC_STATUS and a non-null IPD_DISC.
            disdt = Date.Now
            If IpDet.Rows.Count > 0 Then
                If Not IsDBNull(IpDet.Rows(0).Item("IPC_STATUS")) Then
                    If Not IsDBNull(IpDet.Rows(0).Item("IPD_DISC")) Then
                        disdt = Date.Parse(CStr(IpDet.Rows(0).Item("IPD_DISC")))
                    End If
                End If
                admdt = CDate(IpDet.Rows(0).Item("Admitdate"))
            Else
                ' With no admission row, admdt still gets a value, but the create path later reads
                ' IpDet.Rows(0). That read raises, so the save is rolled back and returns False.
                admdt = Date.Now
            End If

            ' An empty Mode is the create path. Mode's default is "", so callers that omit it
            ' always create a new summary.
            If Mode.Length = 0 Then
                ' The exclusive lock lasts until Commit or Rollback, so no other session can take
                ' the same max-plus-one serial between the read below and the insert.
                sSql = " LOCK TABLE " & sClinicalUser & "dischargesummary IN EXCLUSIVE MODE "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()
                sSql = " select nvl(max(DS_SLNO),0)  as DSSlNo from " & sClinicalUser & "dischargesummary "

                cmd.CommandText = sSql
                ' nvl turns an empty table into 0, so the first summary gets 1; if the highest
                ' DS_SLNO is 41, the new one gets 42. ExecuteScalar returns an Object, so the
                ' addition is late-bound before the conversion to Long.
                slno = CType(cmd.ExecuteScalar + 1, Long)

                sSql = " insert into " & sClinicalUser & "dischargesummary(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,DO_CODE,US_CODE,IPC_STATUS,BDC_NO,DSC_MHCODE,CV_SLNO,TR_SLNO,EDT_DATE,DSC_ENTMODE) "
                sSql = sSql & "values( '" & slno & "', "
                ' The invariant "hh:mm:ss tt" text matches the Oracle mask "hh12:mi:ss AM", so a
                ' time of 14:07:09 is sent as "02:07:09 PM" and parsed back to the same value
                ' regardless of server culture.
                sSql = sSql & "to_date('" & admdt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM'), "
                sSql = sSql & "to_date('" & disdt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh12:mi:ss AM'), "
                sSql = sSql & " '" & Replace(IpDet.Rows(0)("ip_no").ToString, "'", "''") & "', "
                sSql = sSql & " '" & Replace(IpDet.Rows(0)("PT_NO").ToString, "'", "''") & "', "
                sSql = sSql & " '" & Replace(do_code, "'", "''") & "',"
                sSql = sSql & " '" & Replace(HttpContext.Current.Session("UserCode"), "'", "''") & "',"
                ' A new header row always starts with IPC_STATUS 'Y', and its EDT_DATE comes from
                ' the database clock (sysdate), not from the web server.
                sSql = sSql & " 'Y',"
                sSql = sSql & " '" & Replace(IpDet.Rows(0)("BD_CODE").ToString, "'", "''") & "',"
                sSql = sSql & " '" & Replace(HttpContext.Current.Session("HoCode"), "'", "''") & "',"
                sSql = sSql & " '" & Replace(CvSlno, "'", "''") & "',"
                sSql = sSql & " '" & Replace(TrSlno, "'", "''") & "',"
                sSql = sSql & "sysdate,"
                ' DSC_ENTMODE records the layout used. Edit calls later filter on
                ' nvl(DSC_ENTMODE,'O'), so 'N' rows are reached only with NewMode "Y" and 'O' or
                ' null rows only without it.
                If NewMode = "Y" Then
                    sSql = sSql & "'N'"
                Else
                    sSql = sSql & "'O'"
                End If
                sSql = sSql & ") "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()


                sSql = ""
                ' Only an admission still marked ADM moves to DSP; any other current status is
                ' left as it is.
                sSql = " update ipadmiss set IPC_CURSTATUS='DSP' where IP_NO='" & Replace(IpDet.Rows(0)("ip_no").ToString, "'", "''") & "' and IPC_CURSTATUS='ADM' "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                ' Items whose DischargeText is empty are skipped entirely on the create path, so
                ' they leave no detail row and no column update.
                For Each datas In _dischargeListDto
                    With datas
                        If .DischargeText.ToString <> "" Then
                            sSql = ""
                            If NewMode = "Y" Then
                                ' The select mainly gives dtFormDet the table's column schema for
                                ' NewRow. Any rows it loads arrive Unchanged, so the adapter's
                                ' Update does not send them again.
                                sSql = "Select * from " & sClinicalUser & "dischargesummaryhtml  WHERE DS_SLNO='" & slno & "' "
                                cmd.CommandText = sSql
                                dr1 = cmd.ExecuteReader
                                Using dr1
                                    dtFormDet.Load(dr1)
                                End Using
                                sSql = " insert into " & sClinicalUser & "dischargesummaryhtml(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,DO_CODE,US_CODE,DSD_EDTDATE,DSD_ENTDATE,DTN_SLNO,DSC_HEAD,DSC_DESCRIPTION,MH_CODE) "
                                ' OleDb binds "?" placeholders by position, not by name, so the
                                ' thirteen parameters below must stay in the same order as the
                                ' column list. Each parameter's source column name ties it to the
                                ' matching DataRow field.
                                sSql = sSql & " Values(?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                cmd.CommandText = sSql
                                cmd.Parameters.Clear()
                                cmd.Parameters.Add(New OleDbParameter("DS_SLNO", OleDbType.Numeric, 10, "DS_SLNO"))
                                cmd.Parameters.Add(New OleDbParameter("IPD_DATE", OleDbType.Date, 30, "IPD_DATE"))
                                cmd.Parameters.Add(New OleDbParameter("IPD_DISC", OleDbType.Date, 30, "IPD_DISC"))
                                cmd.Parameters.Add(New OleDbParameter("IP_NO", OleDbType.Char, 10, "IP_NO"))
                                cmd.Parameters.Add(New OleDbParameter("PT_NO", OleDbType.Char, 10, "PT_NO"))
                                cmd.Parameters.Add(New OleDbParameter("DO_CODE", OleDbType.Char, 4, "DO_CODE"))
                                cmd.Parameters.Add(New OleDbParameter("US_CODE", OleDbType.Char, 4, "US_CODE"))
                                cmd.Parameters.Add(New OleDbParameter("DSD_EDTDATE", OleDbType.Date, 30, "DSD_EDTDATE"))
                                cmd.Parameters.Add(New OleDbParameter("DSD_ENTDATE", OleDbType.Date, 30, "DSD_ENTDATE"))
                                cmd.Parameters.Add(New OleDbParameter("DTN_SLNO", OleDbType.Numeric, 5, "DTN_SLNO"))
                                cmd.Parameters.Add(New OleDbParameter("DSC_HEAD", OleDbType.VarChar, 200, "DSC_HEAD"))
                                cmd.Parameters.Add(New OleDbParameter("DSC_DESCRIPTION", OleDbType.LongVarChar, Integer.MaxValue, "DSC_DESCRIPTION"))
                                cmd.Parameters.Add(New OleDbParameter("MH_CODE", OleDbType.Char, 2, "MH_CODE"))
                                ' The command, with its open transaction, becomes the adapter's
                                ' InsertCommand, so the row insert joins the same transaction as
                                ' the header insert.
                                da.InsertCommand = cmd
                                dr = dtFormDet.NewRow
                                With dr
                                    .Item("DS_SLNO") = slno
                                    .Item("IPD_DATE") = admdt
                                    .Item("IPD_DISC") = disdt
                                    .Item("IP_NO") = IpDet.Rows(0)("ip_no").ToString
                                    .Item("PT_NO") = IpDet.Rows(0)("PT_NO").ToString
                                    .Item("DO_CODE") = do_code
                                    .Item("US_CODE") = HttpContext.Current.Session("UserCode")
                                    .Item("DSD_EDTDATE") = System.DateTime.Today
                                    .Item("DSD_ENTDATE") = System.DateTime.Today
                                    .Item("DTN_SLNO") = datas.ColumnCode
                                    .Item("DSC_HEAD") = datas.ColumnName
                                    ' For date-mode items DSC_DESCRIPTION is never assigned, so
                                    ' the detail row is inserted with DBNull there and keeps only
                                    ' the code and heading.
                                    If datas.textmode = "D" Then
                                    Else
                                        .Item("DSC_DESCRIPTION") = datas.DischargeText
                                    End If
                                    .Item("MH_CODE") = HttpContext.Current.Session("HoCode")
                                End With
                                dtFormDet.Rows.Add(dr)
                                ' Update sends only rows in the Added state, which is the single
                                ' row just added. After success the adapter accepts the changes,
                                ' so later iterations that reuse dtFormDet do not insert it again.
                                da.Update(dtFormDet)
                            Else
                                ' In the column layout each item becomes one column of the new
                                ' header row, named by ColumnName and matched by the new slno.
                                If .textmode = "D" Then
                                    ' DischargeText must parse as a date; text that does not
                                    ' throws here, and the whole save, including the header
                                    ' insert, is rolled back.
                                    Dim dateval As DateTime = Convert.ToDateTime(.DischargeText.ToString)
                                    ' SummaryColumnName throws for a name that is not a plain
                                    ' identifier. That exception reaches the Catch block, which
                                    ' rolls back and returns False.
                                    sSql = " update " & sClinicalUser & "dischargesummary set " & SummaryColumnName(datas.ColumnName) & "= to_date('" & dateval.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM')" & _
                                                " where DS_SLNO='" & slno & "' "
                                Else
                                    sSql = " update " & sClinicalUser & "dischargesummary set " & SummaryColumnName(datas.ColumnName) & "='" & Replace(datas.DischargeText, "'", "''") & "'" & _
                                                      " where DS_SLNO='" & slno & "' "
                                End If

                                cmd.CommandText = sSql
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                    End With
                Next

            Else
                ' The edit path with NewMode "Y" inserts detail rows for the existing summary
                ' Dsslno, then refreshes its header fields.
                If NewMode = "Y" Then
                    ' Whether GetDisSummaryDetl returns rows for this admission and serial decides
                    ' if each item first goes through UpdateItem, or if every item is inserted as
                    ' new.
                    IpDschk = GetDisSummaryDetl(ip_no, Dsslno, 0)
                    If Not IsNothing(IpDschk) And IpDschk.Rows.Count > 0 Then
                        For Each dr21 In _dischargeListDto
                            With dr21
                                ' Only when UpdateItem returns False is a new detail row inserted,
                                ' and only if its text is non-empty.
                                If UpdateItem(dr21, ip_no, Dsslno) = False Then
                                    If .DischargeText.ToString <> "" Then
                                        ' The filter on serial, item code and admission loads any
                                        ' existing row for the same item. Loaded rows are
                                        ' Unchanged, so only the new row below is inserted.
                                        sSql = "Select * from " & sClinicalUser & "dischargesummaryhtml  WHERE DS_SLNO='" & Dsslno & "' AND DTN_SLNO='" & Replace(dr21.ColumnCode, "'", "''") & "' AND IP_NO='" & Replace(ip_no, "'", "''") & "' "
                                        cmd.CommandText = sSql
                                        dr22 = cmd.ExecuteReader
                                        Using dr22
                                            dtFormDet.Load(dr22)
                                        End Using
                                        sSql = " insert into " & sClinicalUser & "dischargesummaryhtml(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,DO_CODE,US_CODE,DSD_EDTDATE,DSD_ENTDATE,DTN_SLNO,DSC_HEAD,DSC_DESCRIPTION,MH_CODE) "
                                        sSql = sSql & " Values(?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        cmd.CommandText = sSql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.Add(New OleDbParameter("DS_SLNO", OleDbType.Numeric, 10, "DS_SLNO"))
                                        cmd.Parameters.Add(New OleDbParameter("IPD_DATE", OleDbType.Date, 30, "IPD_DATE"))
                                        cmd.Parameters.Add(New OleDbParameter("IPD_DISC", OleDbType.Date, 30, "IPD_DISC"))
                                        cmd.Parameters.Add(New OleDbParameter("IP_NO", OleDbType.Char, 10, "IP_NO"))
                                        cmd.Parameters.Add(New OleDbParameter("PT_NO", OleDbType.Char, 10, "PT_NO"))
                                        cmd.Parameters.Add(New OleDbParameter("DO_CODE", OleDbType.Char, 4, "DO_CODE"))
                                        cmd.Parameters.Add(New OleDbParameter("US_CODE", OleDbType.Char, 4, "US_CODE"))
                                        cmd.Parameters.Add(New OleDbParameter("DSD_EDTDATE", OleDbType.Date, 30, "DSD_EDTDATE"))
                                        cmd.Parameters.Add(New OleDbParameter("DSD_ENTDATE", OleDbType.Date, 30, "DSD_ENTDATE"))
                                        cmd.Parameters.Add(New OleDbParameter("DTN_SLNO", OleDbType.Numeric, 5, "DTN_SLNO"))
                                        cmd.Parameters.Add(New OleDbParameter("DSC_HEAD", OleDbType.VarChar, 200, "DSC_HEAD"))
                                        cmd.Parameters.Add(New OleDbParameter("DSC_DESCRIPTION", OleDbType.LongVarChar, Integer.MaxValue, "DSC_DESCRIPTION"))
                                        cmd.Parameters.Add(New OleDbParameter("MH_CODE", OleDbType.Char, 2, "MH_CODE"))
                                        da.InsertCommand = cmd
                                        dr2 = dtFormDet.NewRow
                                        With dr2
                                            ' Detail rows on the edit path carry the caller's
                                            ' Dsslno rather than a new serial, and IP_NO and PT_NO
                                            ' still come from the admission lookup.
                                            .Item("DS_SLNO") = Dsslno
                                            .Item("IPD_DATE") = admdt
                                            .Item("IPD_DISC") = disdt
                                            .Item("IP_NO") = IpDet.Rows(0)("ip_no").ToString
                                            .Item("PT_NO") = IpDet.Rows(0)("PT_NO").ToString
                                            .Item("DO_CODE") = do_code
                                            .Item("US_CODE") = HttpContext.Current.Session("UserCode")
                                            .Item("DSD_EDTDATE") = System.DateTime.Today
                                            .Item("DSD_ENTDATE") = System.DateTime.Today
                                            .Item("DTN_SLNO") = dr21.ColumnCode
                                            .Item("DSC_HEAD") = dr21.ColumnName
                                            If dr21.textmode = "D" Then
                                            Else
                                                .Item("DSC_DESCRIPTION") = dr21.DischargeText
                                            End If
                                            .Item("MH_CODE") = HttpContext.Current.Session("HoCode")
                                        End With
                                        dtFormDet.Rows.Add(dr2)
                                        da.Update(dtFormDet)
                                    End If
                                End If
                            End With
                        Next
                    Else
                        ' With no existing detail rows, every non-empty item is inserted directly,
                        ' without consulting UpdateItem.
                        For Each dr31 In _dischargeListDto
                            With dr31
                                If .DischargeText.ToString <> "" Then
                                    sSql = ""
                                    sSql = "Select * from " & sClinicalUser & "dischargesummaryhtml  WHERE DS_SLNO='" & Dsslno & "' AND DTN_SLNO='" & Replace(dr31.ColumnCode, "'", "''") & "' AND IP_NO='" & Replace(ip_no, "'", "''") & "' "
                                    cmd.CommandText = sSql
                                    dr32 = cmd.ExecuteReader
                                    Using dr32
                                        dtFormDet.Load(dr32)
                                    End Using
                                    sSql = " insert into " & sClinicalUser & "dischargesummaryhtml(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,DO_CODE,US_CODE,DSD_EDTDATE,DSD_ENTDATE,DTN_SLNO,DSC_HEAD,DSC_DESCRIPTION,MH_CODE) "
                                    sSql = sSql & " Values(?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                    cmd.CommandText = sSql
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.Add(New OleDbParameter("DS_SLNO", OleDbType.Numeric, 10, "DS_SLNO"))
                                    cmd.Parameters.Add(New OleDbParameter("IPD_DATE", OleDbType.Date, 30, "IPD_DATE"))
                                    cmd.Parameters.Add(New OleDbParameter("IPD_DISC", OleDbType.Date, 30, "IPD_DISC"))
                                    cmd.Parameters.Add(New OleDbParameter("IP_NO", OleDbType.Char, 10, "IP_NO"))
                                    cmd.Parameters.Add(New OleDbParameter("PT_NO", OleDbType.Char, 10, "PT_NO"))
                                    cmd.Parameters.Add(New OleDbParameter("DO_CODE", OleDbType.Char, 4, "DO_CODE"))
                                    cmd.Parameters.Add(New OleDbParameter("US_CODE", OleDbType.Char, 4, "US_CODE"))
                                    cmd.Parameters.Add(New OleDbParameter("DSD_EDTDATE", OleDbType.Date, 30, "DSD_EDTDATE"))
                                    cmd.Parameters.Add(New OleDbParameter("DSD_ENTDATE", OleDbType.Date, 30, "DSD_ENTDATE"))
                                    cmd.Parameters.Add(New OleDbParameter("DTN_SLNO", OleDbType.Numeric, 5, "DTN_SLNO"))
                                    cmd.Parameters.Add(New OleDbParameter("DSC_HEAD", OleDbType.VarChar, 200, "DSC_HEAD"))
                                    cmd.Parameters.Add(New OleDbParameter("DSC_DESCRIPTION", OleDbType.LongVarChar, Integer.MaxValue, "DSC_DESCRIPTION"))
                                    cmd.Parameters.Add(New OleDbParameter("MH_CODE", OleDbType.Char, 2, "MH_CODE"))
                                    da.InsertCommand = cmd
                                    dr3 = dtFormDet.NewRow
                                    With dr3
                                        .Item("DS_SLNO") = Dsslno
                                        .Item("IPD_DATE") = admdt
                                        .Item("IPD_DISC") = disdt
                                        .Item("IP_NO") = IpDet.Rows(0)("ip_no").ToString
                                        .Item("PT_NO") = IpDet.Rows(0)("PT_NO").ToString
                                        .Item("DO_CODE") = do_code
                                        .Item("US_CODE") = HttpContext.Current.Session("UserCode")
                                        .Item("DSD_EDTDATE") = System.DateTime.Today
                                        .Item("DSD_ENTDATE") = System.DateTime.Today
                                        .Item("DTN_SLNO") = dr31.ColumnCode
                                        .Item("DSC_HEAD") = dr31.ColumnName
                                        If dr31.textmode = "D" Then
                                        Else
                                            .Item("DSC_DESCRIPTION") = dr31.DischargeText
                                        End If
                                        .Item("MH_CODE") = HttpContext.Current.Session("HoCode")
                                    End With
                                    dtFormDet.Rows.Add(dr3)
                                    da.Update(dtFormDet)
                                End If
                            End With
                        Next
                    End If

                    ' After the items are saved, the header's discharge date, edit time and user
                    ' are refreshed. nvl counts a null DSC_ENTMODE as 'O', so this matches only
                    ' rows created with 'N'.
                    sSql = " update " & sClinicalUser & "dischargesummary set "
                    sSql = sSql & "IPD_DISC = to_date('" & disdt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh12:mi:ss AM'),"
                    sSql = sSql & "EDT_DATE=sysdate,"
                    sSql = sSql & "US_CODE='" & Replace(HttpContext.Current.Session("UserCode"), "'", "''") & "' "
                    sSql = sSql & " where IP_NO='" & Replace(ip_no, "'", "''") & "' and ds_slno='" & Dsslno & "' and nvl(DSC_ENTMODE,'O')='N'"
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                Else
                    ' The column-layout edit has no empty-text check, so an empty text item writes
                    ' an empty string to its column, and an empty date item fails to parse and
                    ' rolls back.
                    For Each dr4 In _dischargeListDto
                        With dr4
                            ' Date items set only their own column and match on ds_slno and entry
                            ' mode. Text items also refresh IPD_DISC, EDT_DATE and US_CODE, and
                            ' they additionally match on IP_NO.
                            If .textmode = "D" Then
                                Dim dateval As DateTime = Convert.ToDateTime(.DischargeText.ToString)
                                sSql = " update " & sClinicalUser & "dischargesummary set " & SummaryColumnName(dr4.ColumnName) & "= to_date('" & dateval.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM')"
                                sSql = sSql & "where ds_slno='" & Dsslno & "' and nvl(DSC_ENTMODE,'O')='O'"
                            Else
                                sSql = " update " & sClinicalUser & "dischargesummary set " & SummaryColumnName(dr4.ColumnName) & "='" & Replace(dr4.DischargeText, "'", "''") & "' , "
                                sSql = sSql & "IPD_DISC = to_date('" & disdt.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh12:mi:ss AM'),"
                                sSql = sSql & "EDT_DATE=sysdate,"
                                sSql = sSql & "US_CODE='" & Replace(HttpContext.Current.Session("UserCode"), "'", "''") & "' "
                                sSql = sSql & " where IP_NO='" & Replace(ip_no, "'", "''") & "' and ds_slno='" & Dsslno & "' and nvl(DSC_ENTMODE,'O')='O'"
                            End If

                            cmd.CommandText = sSql
                            cmd.ExecuteNonQuery()
                        End With
                    Next
                End If
            End If


            ' Commit is reached only after every statement above has succeeded. The explicit Close
            ' happens only on this path, and Dispose in Finally covers the failure path.
            Trans.Commit()
            conn.Close()
            Result = True
        Catch ex As Exception
            ' Rolling back undoes the lock, the header insert, the ipadmiss status change and any
            ' detail rows together.
            If Trans IsNot Nothing Then Trans.Rollback()
            ' The log entry records the class and method names, the exception message and the
            ' request's raw URL; it needs a current HTTP context to build.
            ClsAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Result = False
        Finally
            ' Disposal runs on success and on failure, which also closes a connection left open by
            ' an exception.
            cmd.Dispose()
            conn.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Accepts only a name that starts with a letter and continues with letters, digits, "_", "$"
    ''' or "#"; the \A and \z anchors make the pattern cover the whole string. "ABC_1" passes and is
    ''' returned unchanged, while "A-B", "1ABC" or Nothing raise ArgumentException.
    ''' </summary>
    Private Shared Function SummaryColumnName(ByVal name As String) As String
        If name Is Nothing OrElse Not Regex.IsMatch(name, "\A[A-Za-z][A-Za-z0-9_$#]*\z") Then
            Throw New ArgumentException("Invalid column name: " & name)
        End If
        Return name
    End Function

End Class
