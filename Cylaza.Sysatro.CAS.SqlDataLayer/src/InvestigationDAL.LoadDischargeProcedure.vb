' Loads the discharge investigation and procedure requests for one inpatient and turns them into a
' flat result table for the caller. One Oracle query over the discharge request table joins
' procedure, group, doctor, user, salutation and tax data. Each returned row is copied into a new
' row, with tax, value and serial number worked out in code. For every row, the same open
' connection and command run two follow-up lookups, first approval records and then billing
' records, whose results overwrite status, priority and serial fields in a fixed order. Any
' failure is logged and rethrown wrapped, and the command and connection are disposed in every
' case.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class InvestigationDAL

    ''' <summary>
    ''' Returns one row per discharge request of IP_NO, in DPN_ORDER order. Docode only selects the
    ''' pharmacy setting that decides which description text is shown. The hospital code comes from
    ''' the web session, so this needs a live HttpContext with "hocode" set. An empty result gives a
    ''' table with all columns and no rows.
    ''' </summary>
    Public Function LoadDischargeProcedure(ByVal IP_NO As String, ByVal Docode As String) As DataTable
        Dim AP As AppSettings = New AppSettings
        Dim Oledbcon As OleDbConnection = New OleDbConnection
        Dim Oledbcmd As OleDbCommand = New OleDbCommand
        Dim dtLoadPro As DataTable = New DataTable
        Dim dtRes As DataTable = New DataTable
        ' Objclsdbfx is used only to turn the requested date text back into a DateTime for the
        ' follow-up lookups.
        Dim Objclsdbfx As ClassDbFunctions = New ClassDbFunctions
        Dim dtTax As DataTable = New DataTable
        Dim strQuery As String = ""
        ' taxval is recomputed from scratch for each row and holds only the current row's tax.
        Dim taxval As Double
        Try
            ' The connection is opened once and stays open for the main query and every follow-up
            ' query in the loop.
            Oledbcon.ConnectionString = AP.GetConnectionString()
            Oledbcon.Open()
            ' sClinicalUser is concatenated directly in front of table names in the SQL, so it
            ' must carry any separator those names need.
            sClinicalUser = AP.GetClinicalUser()
            Oledbcmd.Connection = Oledbcon
            ' The DECODE on the pharmacysettings subquery picks the CPT description when
            ' PSC_SHOWCPTDESC is 'Y' for this doctor and hospital code, and the plain description
            ' otherwise, including when no setting row exists. Type maps LAB to 1, RADIOLOGY to 2,
            ' PROCEDURE to 3 and TREATMENT to 4, and other PROCNAME values give NULL. The literal
            ' columns let the copy loop read every field by name; in Oracle an empty string
            ' literal is NULL.
            strQuery = "SELECT dischargeinvgstreq.IP_NO," + _
                "  dischargeinvgstreq.PT_NO," + _
                "  DECODE(" + _
                "  (SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " + sClinicalUser + "pharmacysettings WHERE do_code=?" + _
                "  AND PHC_MHCODE =?" + _
                "  ),'Y',B.pdc_cptdesc,B.PDC_DESC) PDC_DESC," + _
                "  dischargeinvgstreq.OU_CODE," + _
                "  NVL (dischargeinvgstreq.DPN_QTY, 1) Qty," + _
                "  dischargeinvgstreq.DPC_TOOTHNO Tooth," + _
                "  dischargeinvgstreq.RATE," + _
                "  dischargeinvgstreq.DO_CODE," + _
                "  dischargeinvgstreq.PD_CODE," + _
                "  B.CPT_CODE," + _
                "   OUCODE1," + _
                "  dischargeinvgstreq.REMARKS REMARKS," + _
                "     NVL (dischargeinvgstreq.SC_APPROVALREQ, 'N') SC_APPROVALREQ," + _
                "  C.PGC_DESC," + _
                "  DECODE (dischargeinvgstreq.PROCNAME,'LAB', 1,'RADIOLOGY', 2,'TREATMENT', 4, 'PROCEDURE', 3) Type," + _
                "  'true' FUTUREREQUEST," + _
                " TO_CHAR(dischargeinvgstreq.DPD_DATE,'dd/MM/yyyy') FUTURE_DATE," + _
                " TO_CHAR(requested_date,'dd/MM/yyyy hh:mi:ss AM') RequestedDate ," + _
                " DOCTOR.DOC_NAME," + _
                " NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME," + _
                " NVL(SALUTATION.SAC_ALIAS,'Dr') AS DocSalutAlias," + _
                "  B.MH_CODE, '' sc_code, DPN_ORDER,'' INS_SLNO," + _
                " B.PDC_REPTYPE REPORTTYPE,'N' Covered,'N' MasterApprReqd, 'N' OPC_APPReqRequest " + _
                ", 'L' PRO_PRIORITY " + _
                " ,'' PECODE," + _
                " '' POCODE," + _
                " '' OuCode," + _
                " '' GPrSlNO," + _
                " '' GIncSlNo," + _
                " '' GPrcCode," + _
                " '' GInstrns," + _
                " '' GPecDesc," + _
                " '' GDirection," + _
                " '' GClinicalInfo, " + _
                " '' PO_SLNO," + _
                " '' ToothNo," + _
                " '' ToothSlno," + _
                " '' DETCOORDS," + _
                " '' Surface," + _
                " '' DPocPdCode,nvl(TAX.TXN_SALPER,0) TXN_SALPER, nvl(TAX.TXN_CESSPER,0) TXN_CESSPER"
            ' These are old-style Oracle joins. The (+) marks make DOCTOR, TAX and SALUTATION
            ' optional, so a request with no doctor or tax code still comes back. USERS, PROGROUP
            ' and PROCATEGORY are inner joins and drop requests that have no match.
            strQuery += "                    FROM " + sClinicalUser + "dischargeinvgstreq ,"
            strQuery += "                      VW_PRODESCRIPTION B,"
            strQuery += "                      PROGROUP C,"
            strQuery += "                      PROCATEGORY D,    "
            strQuery += "                      DOCTOR,"
            strQuery += "                      USERS,"
            strQuery += "    SALUTATION,TAX "
            strQuery += "    WHERE dischargeinvgstreq.PD_CODE = B.PD_CODE"
            strQuery += "   AND B.PG_CODE     = C.pg_code"
            strQuery += "   AND C.PC_CODE     = D.PC_CODE"
            strQuery += "    AND dischargeinvgstreq.DO_CODE     =DOCTOR.DO_CODE(+)"
            ' Because TAX is outer-joined, the NVL calls on TXN_SALPER and TXN_CESSPER give 0
            ' percent when a procedure has no tax code, so the tax arithmetic below never meets
            ' DBNull there.
            strQuery += "    AND B.PDC_TAXCODE    =TAX.TX_CODE(+)"
            strQuery += "   AND dischargeinvgstreq.US_CODE     =USERS.US_CODE"
            strQuery += "   AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
            strQuery += "   AND dischargeinvgstreq.IP_NO     = ?"
            strQuery += "   and dischargeinvgstreq.dpc_mhcode=?"
            strQuery += "  and B.MH_CODE=?"
            ' The DPN_ORDER ordering matters to the serial numbering in the loop: each row with
            ' order 99 is numbered after the rows already added before it.
            strQuery += " ORDER BY dischargeinvgstreq.DPN_ORDER"

            Oledbcmd.CommandText = strQuery
            ' OleDb binds '?' markers by position, not by name, so these five values must stay in
            ' marker order: doctor code and hospital code for the settings subquery, then IP_NO,
            ' then the hospital code twice for the request and description filters. Concatenating
            ' with "" turns Nothing into an empty string and binds each value as text.
            Oledbcmd.Parameters.AddWithValue("?", "" & Docode)
            ' ASP.NET session keys are case-insensitive, so "hocode" and "HOCODE" read the same
            ' entry.
            Oledbcmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("hocode"))
            Oledbcmd.Parameters.AddWithValue("?", "" & IP_NO)
            Oledbcmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HOCODE"))
            Oledbcmd.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HOCODE"))
            ' Using closes the reader before any follow-up command runs, because the connection
            ' cannot serve a second reader while one is open.
            Using reader = Oledbcmd.ExecuteReader()
                dtLoadPro.Load(reader)
            End Using

            ' Columns added without a type are String columns, so numbers such as TaxAmount and
            ' ItemSlno are stored as text. Only Value is typed Double.
            dtRes.Columns.Add("PdCode") '0
            dtRes.Columns.Add("Description") '1
            dtRes.Columns.Add("CPT") '2
            dtRes.Columns.Add("Rate") '3
            dtRes.Columns.Add("TaxAmount")
            dtRes.Columns.Add("TaxPer")
            dtRes.Columns.Add("CessPer")
            dtRes.Columns.Add("Qty")
            dtRes.Columns.Add("Tooth")
            dtRes.Columns.Add("Value", GetType(Double))
            dtRes.Columns.Add("Remarks")
            dtRes.Columns.Add("Scheme")
            dtRes.Columns.Add("ApprovalRequired")
            dtRes.Columns.Add("OutletCode")
            dtRes.Columns.Add("ApprovalStatus")
            dtRes.Columns.Add("Billed")
            dtRes.Columns.Add("Group")
            dtRes.Columns.Add("Type")
            dtRes.Columns.Add("Priority")
            dtRes.Columns.Add("ItemSlno")
            dtRes.Columns.Add("IsFutureRequest")
            dtRes.Columns.Add("FutureDate")
            dtRes.Columns.Add("RequestedDate")
            dtRes.Columns.Add("PRSlno")
            dtRes.Columns.Add("DOC_NAME")
            dtRes.Columns.Add("USERNAME")
            dtRes.Columns.Add("DocSalutAlias")
            dtRes.Columns.Add("REPORTTYPE")
            dtRes.Columns.Add("OPC_APPReqRequest")
            dtRes.Columns.Add("ProcedurePriority")
            dtRes.Columns.Add("SC_CODE")
            dtRes.Columns.Add("ORDER_DATE")
            dtRes.Columns.Add("DocRateEdited")
            dtRes.Columns.Add("PECODE")
            dtRes.Columns.Add("pocode")
            dtRes.Columns.Add("OuCode")
            dtRes.Columns.Add("GIncSlNo")
            dtRes.Columns.Add("GPrSlNO")
            dtRes.Columns.Add("INS_SLNO")
            dtRes.Columns.Add("GPrcCode")
            dtRes.Columns.Add("GInstrns")
            dtRes.Columns.Add("GPecDesc")
            dtRes.Columns.Add("GDirection")
            dtRes.Columns.Add("GClinicalInfo")
            dtRes.Columns.Add("PO_SLNO")
            dtRes.Columns.Add("ToothNo")
            dtRes.Columns.Add("ToothSlno")
            dtRes.Columns.Add("DETCOORDS")
            dtRes.Columns.Add("Surface")
            dtRes.Columns.Add("DPocPdCode")
            dtRes.Columns.Add("MasterApprReqd")

            taxval = 0
            For Each row As DataRow In dtLoadPro.Rows
                Dim ResRow As DataRow = dtRes.NewRow
                ResRow("PdCode") = row("PD_CODE")
                ResRow("Description") = row("PDC_DESC")
                ResRow("CPT") = row("CPT_CODE")
                ResRow("Rate") = row("Rate")
                ' Tax is the sales percentage plus the cess percentage of the unit rate, not of
                ' Rate times Qty, and a NULL rate counts as 0. Example: Rate 200, TXN_SALPER 5 and
                ' TXN_CESSPER 1 give 200*5/100 = 10, then 10 + 200*1/100 = 12, which is stored in
                ' TaxAmount.
                taxval = ((IIf(IsDBNull(row("Rate")), 0, row("Rate")) * row("TXN_SALPER")) / 100)
                taxval = taxval + ((IIf(IsDBNull(row("Rate")), 0, row("Rate")) * row("TXN_CESSPER")) / 100)
                ResRow("TaxAmount") = taxval
                ResRow("TaxPer") = row("TXN_SALPER")
                ResRow("CessPer") = row("TXN_CESSPER")
                ResRow("Qty") = row("Qty")
                ResRow("Tooth") = row("Tooth")
                ' Value is quantity times rate, with NULLs treated as 0. Qty is already defaulted
                ' to 1 by NVL in the query, so Qty 3 and Rate 150 give 450, while a missing Qty
                ' with Rate 150 gives 150.
                ResRow("Value") = IIf(IsDBNull(row("Qty")), 0, row("Qty")) * IIf(IsDBNull(row("Rate")), 0, row("Rate"))
                ResRow("Remarks") = row("REMARKS")
                ResRow("Group") = row("PGC_DESC")
                ResRow("Type") = row("Type")
                ' Scheme is "I" when an insurance serial and a scheme code are both present and
                ' the row is covered, "Y" when the scheme code is present and covered, and "N"
                ' otherwise. VB And evaluates every operand, so Covered is compared even when the
                ' codes are null.
                If Not IsDBNull(row("INS_SLNO")) And Not IsDBNull(row("SC_CODE")) And row("Covered") = "Y" Then 'In Progress
                    ResRow("Scheme") = "I"
                ElseIf Not IsDBNull(row("SC_CODE")) And row("Covered") = "Y" Then
                    ResRow("Scheme") = "Y"
                Else
                    ResRow("Scheme") = "N"
                End If

                ResRow("ApprovalRequired") = row("SC_APPROVALREQ")
                ResRow("OutletCode") = row("OUCODE1")
                ' These defaults stand until a follow-up lookup finds a matching record. With no
                ' match, a row keeps ApprovalStatus "NotRequired" and Priority "L".
                ResRow("ApprovalStatus") = "NotRequired"
                ResRow("Priority") = "L"
                ' A DPN_ORDER of 99 gets the next serial after the largest ItemSlno already in
                ' dtRes, instead of 99 itself. Example: earlier rows numbered 1, 2 and 5 make the
                ' next 99 row 6 and a second 99 row 7, and a 99 row that comes first gets 1. If
                ' every earlier row has a null ItemSlno, no maximum is found and this row's
                ' ItemSlno stays null.
                If Not IsDBNull(row("DPN_ORDER")) AndAlso row("DPN_ORDER") = 99 Then
                    If dtRes.Rows.Count > 0 Then
                        Dim dr As DataRow() = New DataRow() {}
                        For Each slRow As DataRow In dtRes.Rows
                            ' dr holds at most one row, the current maximum. Values are compared
                            ' through CDbl because the column stores text, so "10" ranks above
                            ' "9".
                            If Not IsDBNull(slRow("ItemSlno")) AndAlso (dr.Length = 0 OrElse CDbl(slRow("ItemSlno")) > CDbl(dr(0)("ItemSlno"))) Then
                                dr = New DataRow() {slRow}
                            End If
                        Next
                        If dr.Length > 0 Then
                            ' Late binding converts the stored text to a number before adding 1,
                            ' so "5" becomes 6.
                            ResRow("ItemSlno") = dr(0)("ItemSlno") + 1
                        End If
                    Else
                        ResRow("ItemSlno") = 1
                    End If
                Else
                    ' Any other order value, including null, is copied unchanged as the serial.
                    ResRow("ItemSlno") = row("DPN_ORDER")
                End If

                ResRow("Billed") = "N"
                ResRow("IsFutureRequest") = row("FUTUREREQUEST")
                ' Each nullable text field from the query is replaced by an empty string, so
                ' callers see "" rather than DBNull in these columns.
                If Not IsDBNull(row("Future_date")) Then
                    ResRow("FutureDate") = row("Future_date")
                Else
                    ResRow("FutureDate") = ""
                End If

                If Not IsDBNull(row("RequestedDate")) Then
                    ResRow("RequestedDate") = row("RequestedDate")
                Else
                    ResRow("RequestedDate") = ""
                End If
                If Not IsDBNull(row("DOC_NAME")) Then
                    ResRow("DOC_NAME") = row("DOC_NAME")
                Else
                    ResRow("DOC_NAME") = ""
                End If

                If Not IsDBNull(row("USERNAME")) Then
                    ResRow("USERNAME") = row("USERNAME")
                Else
                    ResRow("USERNAME") = ""
                End If
                If Not IsDBNull(row("DocSalutAlias")) Then
                    ResRow("DocSalutAlias") = row("DocSalutAlias")
                Else
                    ResRow("DocSalutAlias") = ""
                End If
                If Not IsDBNull(row("REPORTTYPE")) Then
                    ResRow("REPORTTYPE") = row("REPORTTYPE")
                Else
                    ResRow("REPORTTYPE") = ""
                End If
                If Not IsDBNull(row("OPC_APPReqRequest")) Then
                    ResRow("OPC_APPReqRequest") = row("OPC_APPReqRequest")
                Else
                    ResRow("OPC_APPReqRequest") = ""
                End If

                If Not IsDBNull(row("PECODE")) Then
                    ResRow("PECODE") = row("PECODE")
                Else
                    ResRow("PECODE") = ""
                End If

                If Not IsDBNull(row("POCODE")) Then
                    ResRow("POCODE") = row("POCODE")
                Else
                    ResRow("POCODE") = ""
                End If

                If Not IsDBNull(row("OuCode")) Then
                    ResRow("OuCode") = row("OuCode")
                Else
                    ResRow("OuCode") = ""
                End If

                If Not IsDBNull(row("GIncSlNo")) Then
                    ResRow("GIncSlNo") = row("GIncSlNo")
                Else
                    ResRow("GIncSlNo") = ""
                End If

                If Not IsDBNull(row("GPrSlNO")) Then
                    ResRow("GPrSlNO") = row("GPrSlNO")
                Else
                    ResRow("GPrSlNO") = ""
                End If

                If Not IsDBNull(row("INS_SLNO")) Then
                    ResRow("INS_SLNO") = row("INS_SLNO")
                Else
                    ResRow("INS_SLNO") = ""
                End If

                If Not IsDBNull(row("GPrcCode")) Then
                    ResRow("GPrcCode") = row("GPrcCode")
                Else
                    ResRow("GPrcCode") = ""
                End If

                If Not IsDBNull(row("GInstrns")) Then
                    ResRow("GInstrns") = row("GInstrns")
                Else
                    ResRow("GInstrns") = ""
                End If

                If Not IsDBNull(row("GPecDesc")) Then
                    ResRow("GPecDesc") = row("GPecDesc")
                Else
                    ResRow("GPecDesc") = ""
                End If

                If Not IsDBNull(row("GDirection")) Then
                    ResRow("GDirection") = row("GDirection")
                Else
                    ResRow("GDirection") = ""
                End If

                If Not IsDBNull(row("GClinicalInfo")) Then
                    ResRow("GClinicalInfo") = row("GClinicalInfo")
                Else
                    ResRow("GClinicalInfo") = ""
                End If

                If Not IsDBNull(row("PO_SLNO")) Then
                    ResRow("PO_SLNO") = row("PO_SLNO")
                Else
                    ResRow("PO_SLNO") = ""
                End If

                If Not IsDBNull(row("ToothNo")) Then
                    ResRow("ToothNo") = row("ToothNo")
                Else
                    ResRow("ToothNo") = ""
                End If

                If Not IsDBNull(row("ToothSlno")) Then
                    ResRow("ToothSlno") = row("ToothSlno")
                Else
                    ResRow("ToothSlno") = ""
                End If

                If Not IsDBNull(row("DETCOORDS")) Then
                    ResRow("DETCOORDS") = row("DETCOORDS")
                Else
                    ResRow("DETCOORDS") = ""
                End If

                If Not IsDBNull(row("Surface")) Then
                    ResRow("Surface") = row("Surface")
                Else
                    ResRow("Surface") = ""
                End If

                If Not IsDBNull(row("DPocPdCode")) Then
                    ResRow("DPocPdCode") = row("DPocPdCode")
                Else
                    ResRow("DPocPdCode") = ""
                End If

                If Not IsDBNull(row("MasterApprReqd")) Then
                    ResRow("MasterApprReqd") = row("MasterApprReqd")
                Else
                    ResRow("MasterApprReqd") = ""
                End If

                ' A future request's approval record is matched on two dates: FUTURE_DATE text is
                ' bound against INS_DATE, and the calendar day of the requested time is inlined as
                ' a dd/MM/yyyy literal against the ordered date.
                If ResRow("IsFutureRequest") = "true" Then

                    Dim futuredate As DateTime
                    ' The format passed here matches the TO_CHAR mask the main query used to
                    ' produce RequestedDate, so the text is read back in the same layout.
                    Objclsdbfx.ConvertToDate(row("RequestedDate"), futuredate, "dd/MM/yyyy hh:mm:ss tt")
                    strQuery = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY,nvl(INC_CLOSE,'N') CLOSE,to_char(INSPROCREQMST.IND_ORDERED_DATE,'dd/MM/yyyy hh:mi:ss AM') ORDER_DATE from INSPROCREQMST,INSPROCREQDETL  "
                    strQuery += " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.PT_NO=? and INSPROCREQDETL.PD_CODE=?  AND  "
                    strQuery += " INSPROCREQMST.INS_DATE = TO_DATE( ?,'dd/mm/yyyy') and  "
                    ' Formatting with InvariantCulture keeps the "/" separators and the digits
                    ' fixed whatever the server culture, so the text always matches TO_DATE's
                    ' 'dd/MM/yyyy' mask.
                    strQuery += String.Concat(" TRUNC(IND_ORDERED_DATE)=TO_DATE('", futuredate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), "','dd/MM/yyyy') and DO_CODE=? ")

                    Oledbcmd.CommandText = strQuery
                    ' The command is reused, so clearing is required; otherwise the main query's
                    ' five parameters would stay bound ahead of the new ones.
                    Oledbcmd.Parameters.Clear()
                    ' Four markers take four values in order: patient, procedure, future date
                    ' text, doctor.
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("PT_NO"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("PD_CODE"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("Future_date"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("DO_CODE"))
                    Using reader = Oledbcmd.ExecuteReader()
                        ' If several approval records match, each one overwrites the fields, so
                        ' the last row read decides status, priority, serial and order date.
                        While reader.Read()
                            ' INS_MARK Y means approved and R means rejected. Otherwise the
                            ' CLOSE flag decides: S means sent, any other value not approved.
                            If Not reader.IsDBNull(1) Then
                                If reader.GetValue(1) = "Y" Then
                                    ResRow("ApprovalStatus") = "Approved"
                                ElseIf reader.GetValue(1) = "R" Then
                                    ResRow("ApprovalStatus") = "Rejected"
                                Else
                                    If Not reader.IsDBNull(5) AndAlso reader.GetValue(5) = "S" Then
                                        ResRow("ApprovalStatus") = "Sent"
                                    Else
                                        ResRow("ApprovalStatus") = "NotApproved"
                                    End If

                                End If
                            End If
                            ' Columns are read by position in the select list: 0 is INC_SLNO, 4 is
                            ' the priority with an 'L' default, and 6 is the formatted ordered
                            ' date.
                            ResRow("Priority") = reader.GetValue(4)
                            ResRow("PRSlno") = reader.GetValue(0)
                            ResRow("ORDER_DATE") = reader.GetValue(6)
                        End While
                    End Using



                Else
                    ' For a non-future request, the approval record may fall anywhere within the
                    ' calendar day of VSD_DATE, built as a range from 00:00:00 to 23:59:59. Only
                    ' patient, procedure and doctor are bound, so there are three parameters here.
                    strQuery = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY,nvl(INC_CLOSE,'N') CLOSE,to_char(INSPROCREQMST.INS_DATE,'dd/MM/yyyy hh:mi:ss AM') ORDER_DATE from INSPROCREQMST,INSPROCREQDETL  "
                    strQuery += " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.PT_NO=? and INSPROCREQDETL.PD_CODE=?  AND  "
                    strQuery += " INSPROCREQMST.INS_DATE between TO_DATE('" & CDate(row("VSD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    strQuery += String.Concat(" TO_DATE('", CDate(row("VSD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), " 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE=? ")
                    Oledbcmd.CommandText = strQuery
                    Oledbcmd.Parameters.Clear()
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("PT_NO"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("PD_CODE"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("DO_CODE"))
                    Using reader = Oledbcmd.ExecuteReader()
                        While reader.Read()
                            If Not reader.IsDBNull(1) Then
                                If reader.GetValue(1) = "Y" Then
                                    ResRow("ApprovalStatus") = "Approved"
                                ElseIf reader.GetValue(1) = "R" Then
                                    ResRow("ApprovalStatus") = "Rejected"
                                Else
                                    If Not reader.IsDBNull(5) AndAlso reader.GetValue(5) = "S" Then
                                        ResRow("ApprovalStatus") = "Sent"
                                    Else
                                        ResRow("ApprovalStatus") = "NotApproved"
                                    End If

                                End If
                            End If
                            ResRow("Priority") = reader.GetValue(4)
                            ResRow("PRSlno") = reader.GetValue(0)
                            ResRow("ORDER_DATE") = reader.GetValue(6)
                        End While
                    End Using

                End If


                ' The billing lookup runs after the approval lookup. Its priority and serial
                ' overwrite the approval values, but its order date is used only when the status
                ' is still "NotRequired".
                If ResRow("IsFutureRequest") = "true" Then

                    Dim FrDate As DateTime
                    ' This repeats the approval step's parse into its own variable, so the billing
                    ' match uses the same requested day.
                    Objclsdbfx.ConvertToDate(row("RequestedDate"), FrDate, "dd/MM/yyyy hh:mm:ss tt")
                    ' Billed is "Y" when the matched detail has a BMC_SLNO. In Oracle an NVL to an
                    ' empty string still yields NULL, so a missing BMC_SLNO reads as DBNull and
                    ' gives "N".
                    strQuery = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.BMC_SLNO,'') BMC_SLNO,nvl(PATPROCDREQMST.PRC_PRIORITY,'L'),nvl(PATPROCDREQDET.REMARKS,''),to_char(PATPROCDREQMST.PRD_ORDERED_DATE,'dd/MM/yyyy hh:mi:ss AM') ORDER_DATE,NVL(PATPROCDREQDET.prc_docrateedited,'N') DocRateEdited From PATPROCDREQMST,PATPROCDREQDET  "
                    strQuery += "                    Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQMST.PT_NO=? and PATPROCDREQDET.PD_CODE=?  AND  "
                    strQuery += "                    PATPROCDREQMST.PRD_DATE = TO_DATE(? ,'dd/mm/yyyy') and  "
                    strQuery += String.Concat("                   TRUNC(PATPROCDREQMST.PRD_ORDERED_DATE)= TO_DATE('", FrDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), "','dd/MM/yyyy') and DO_CODE=? ")
                    Oledbcmd.CommandText = strQuery
                    Oledbcmd.Parameters.Clear()
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("PT_NO"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("PD_CODE"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("Future_date"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("DO_CODE"))
                    Using reader = Oledbcmd.ExecuteReader()
                        While reader.Read()
                            If Not reader.IsDBNull(1) Then
                                ResRow("Billed") = "Y"
                            Else
                                ResRow("Billed") = "N"
                            End If
                            ' Position 2 is the unaliased priority with an 'L' default, and
                            ' position 5 is the doctor-rate-edited flag with an 'N' default.
                            ResRow("Priority") = reader.GetValue(2)
                            ResRow("PRSlno") = reader.GetValue(0)
                            If ResRow("ApprovalStatus") = "NotRequired" Then
                                ResRow("ORDER_DATE") = reader.GetValue(4)
                            End If
                            ResRow("DocRateEdited") = reader.GetValue(5)
                        End While
                    End Using

                Else
                    ' This is the same billing match as above, but over the whole VSD_DATE day,
                    ' with three bound values: patient, procedure, doctor.
                    strQuery = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.BMC_SLNO,'') BMC_SLNO,nvl(PATPROCDREQMST.PRC_PRIORITY,'L'),nvl(PATPROCDREQDET.REMARKS,''),to_char(PATPROCDREQMST.PRD_ORDERED_DATE,'dd/MM/yyyy hh:mi:ss AM') ORDER_DATE,NVL(PATPROCDREQDET.prc_docrateedited,'N') DocRateEdited From PATPROCDREQMST,PATPROCDREQDET  "
                    strQuery += "                    Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQMST.PT_NO=? and PATPROCDREQDET.PD_CODE=?  AND  "
                    strQuery += "                    PATPROCDREQMST.PRD_DATE between TO_DATE('" & CDate(row("VSD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    strQuery += String.Concat("                    TO_DATE('", CDate(row("VSD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), " 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE=? ")
                    Oledbcmd.CommandText = strQuery
                    Oledbcmd.Parameters.Clear()
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("PT_NO"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("PD_CODE"))
                    Oledbcmd.Parameters.AddWithValue("?", "" & row("DO_CODE"))
                    Using reader = Oledbcmd.ExecuteReader()
                        While reader.Read()
                            If Not reader.IsDBNull(1) Then
                                ResRow("Billed") = "Y"
                            Else
                                ResRow("Billed") = "N"
                            End If
                            ResRow("Priority") = reader.GetValue(2)
                            ResRow("PRSlno") = reader.GetValue(0)
                            If ResRow("ApprovalStatus") = "NotRequired" Then
                                ResRow("ORDER_DATE") = reader.GetValue(4)
                            End If
                            ResRow("DocRateEdited") = reader.GetValue(5)
                        End While
                    End Using


                End If

                ResRow("ProcedurePriority") = "L"

                ' When neither lookup supplied an order date, the request's own formatted time is
                ' used, so ORDER_DATE becomes "" when RequestedDate was empty.
                If IsDBNull(ResRow("ORDER_DATE")) Then
                    ResRow("ORDER_DATE") = ResRow("RequestedDate")
                End If

                ' SC_CODE is copied raw, so unlike the fields defaulted to "" above, it can be
                ' DBNull.
                ResRow("SC_CODE") = row("SC_CODE")

                dtRes.Rows.Add(ResRow)
                ' AcceptChanges marks each added row Unchanged, so the returned table reports no
                ' pending inserts to a caller that checks row states or GetChanges.
                dtRes.AcceptChanges()
            Next row
            ' Closing here releases the connection before the result is returned. Finally still
            ' disposes it, which is harmless after Close.
            Oledbcon.Close()

            Return dtRes
        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the
            ' requesting URL. This line also reads HttpContext.Current, so it depends on a web
            ' request just as the rest of the method does.
            AP.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " &
                            System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers can see the underlying
            ' OleDb or conversion error behind the generic message.
            Throw New Exception("Failed to Load Investigations", ex)
        Finally
            ' Disposal runs on success and failure alike, so the connection is released even when
            ' a follow-up query throws partway through the loop.
            Oledbcmd.Dispose()
            Oledbcon.Dispose()
        End Try
    End Function
End Class
