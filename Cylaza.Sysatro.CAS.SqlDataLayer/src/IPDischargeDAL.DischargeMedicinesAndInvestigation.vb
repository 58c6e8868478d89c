' Reads inpatient discharge data from an Oracle database through OleDb. It returns the discharge
' medicines, each marked with whether a pharmacy request for it was billed or cancelled, and the
' lab and radiology results offered for the discharge summary. Each method opens its own
' connection and transaction from AppSettings. It builds SQL by joining the class-level
' sClinicalUser prefix to table names and binds values through positional ? markers, so parameters
' must be added in the same order as the markers appear in the finished text. On an exception
' inside Try, each method logs the error with the current request URL and returns Nothing, so
' callers test the result for Nothing.
Imports System.Data.OleDb
Imports System.Web
Partial Public Class IPDischargeDAL

#Region "Discharege Medicine"
    ''' <summary>
    ''' Builds the result in two passes. One joined query loads every medicine line of the patient's
    ''' discharge summaries. Then each row gets a per-item lookup into the pharmacy drug request
    ''' tables, which fills the added columns DR_SLNO, Billed and Cancelled. Rows come back ordered
    ''' by DSN_ORDER.
    ''' </summary>
    Public Function GetDischargeMedicines(ByVal IpNo As String, ByVal Ptno As String, Optional ByVal Dsslno As Long = 0, Optional ByVal sEntry As String = "") As DataTable

        Dim cn As New OleDbCommand, trns As OleDbTransaction
        Dim cnApp As New OleDbConnection
        Dim sSql As String = ""
        Dim OldAdmno As String = ""
        Dim drgDosCode As String = "", sDoccode As String = ""
        Dim Dis As New AppSettings
        Dim ClDB As New ClassDbFunctions
        Dim oHospSettings As New Core.HospitalSettingsDto
        Dim oSetDAL As New SettingsDAL
        Dim oDocSetDto As New Core.DoctorSettingsDto
        Dim oIPConsultDAL As New IPConsultDAL
        Dim oIPConsultDto As New Core.IPConsultDto
        Dim total As Integer = 0
        Dim billedTotal As Integer = 0
        Dim Dssln As Long = 0
        Dim Srno As Integer = 0
        Dim DrSlno As Integer = 0
        Dim MedRemCode As String = ""
        Dim ItemCode As String = ""
        Dim dt As New DataTable
        ' sClinicalUser is a field shared by the whole partial class and is overwritten on each
        ' call. Its text is concatenated straight in front of table names, so it becomes part of
        ' each qualified name.
        sClinicalUser = Dis.GetClinicalUser()
        ' Opening the connection and starting the transaction happen before Try, so a connection
        ' failure here reaches the caller as an exception instead of a Nothing result.
        cnApp.ConnectionString = Dis.GetConnectionString()
        cnApp.Open()

        cn.Connection = cnApp
        ' ADO.NET requires every command executed on a connection with a pending local transaction
        ' to carry that transaction, which is why cn.Transaction is set even though this method
        ' only reads.
        trns = cnApp.BeginTransaction
        cn.Transaction = trns
        Try
            sSql = " SELECT " & sClinicalUser & "DISCHARGESUMMARY.DS_SLNO,"
            sSql += sClinicalUser & "DISCHARGEMEDICINE.IT_CODE ItemCode, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DSN_NUMBER Total_Qty, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DSN_DAYS Period, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DSC_MEDICINE GenericName, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.BRAND_NAME MedicineName, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.REMARKS, "
            sSql += "       " & sClinicalUser & "DISCHARGESUMMARY.IP_NO, "
            sSql += "       " & sClinicalUser & "DISCHARGESUMMARY.PT_NO, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DSC_ONLINEYESNO,"
            ' With the multi-dosage mark 'Y', the free-text DSC_MULTIDOSAGE is shown. Otherwise
            ' the dosage master description is used, falling back to INSULINDOSAGE when the outer
            ' join found no dosage master row.
            sSql += "      decode(nvl(DISCHARGEMEDICINE.DSC_MULTIDOSMARK,'N'),'Y',DISCHARGEMEDICINE.DSC_MULTIDOSAGE,nvl(DOSAGEMAST.DSC_DESC,INSULINDOSAGE)) Frequency, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.MR_CODE RouteCode, "
            sSql += "       MEDROUTE.MR_DESC Route, "
            sSql += "       MEDDESC.ITN_MRP Mrp, "
            ' Maps the one-letter period type to display text. For example, 'W' gives 'Weeks' and
            ' 'T' gives 'To be continued'. Any other code yields an empty description.
            sSql += "       DECODE (" & sClinicalUser & "DISCHARGEMEDICINE.DSC_PERIODTYPE, "
            sSql += "               'H', 'Hours',"
            sSql += "               'D', 'Days', "
            sSql += "               'W', 'Weeks', "
            sSql += "               'M', 'Months','T','To be continued','') "
            sSql += "          PeriodTypeDesc, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DSN_ORDER ItemSlno, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.CM_CODE GenericCode, "
            ' These NVL defaults of 1 let quantity arithmetic on the client work even when the
            ' optional dosage master or item quantity is missing.
            sSql += "       NVL(" & sClinicalUser & "DOSAGEMAST.DURATION,1) DURATION, "
            sSql += "       NVL(MEDDESC.ITN_QTY,1) ITN_QTY,  "
            sSql += "       NVL(VSN_QTY,0) Dosage,  "
            sSql += "       NVL(DSC_STRENGTH,'') Strength,  "
            sSql += "       NVL(" & sClinicalUser & "DOSAGEMAST.QTY,1) QTY,  "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DS_CODE FrequencyCode,  "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DSC_UNCODE UomCode , "
            sSql += "       UOM.UNC_ALIAS UOM,  "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DSC_STRENGTH Strength,  "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE.DSN_RMCODE RemarkCode,  "
            sSql += "       nvl(" & sClinicalUser & "DISCHARGEMEDICINE.DSC_PERIODTYPE,0) PeriodType,  "
            sSql += "     " & sClinicalUser & "DISCHARGESUMMARY.IPD_DATE PrescDate,"
            sSql += " " & sClinicalUser & "DISCHARGEMEDICINE.DMD_DATE MedDate,   "
            sSql += "       nvl(" & sClinicalUser & "DISCHARGEMEDICINE.DSC_MULTIDOSMARK,'N') MultiFrequency,MEDDESC.ITC_CAT_TYPE CATAGORY  "
            sSql += "  FROM " & sClinicalUser & "DISCHARGESUMMARY, "
            sSql += "       " & sClinicalUser & "DISCHARGEMEDICINE, "
            sSql += "       " & sClinicalUser & "DOSAGEMAST, "
            sSql += "       MEDROUTE, "
            sSql += "       MEDDESC, "
            sSql += "       UOM "
            ' The (+) markers make dosage master, route and UOM optional outer joins. MEDDESC is
            ' an inner join, so a medicine line whose item code has no MEDDESC row is left out.
            sSql += " WHERE     (" & sClinicalUser & "DISCHARGEMEDICINE.DS_SLNO = " & sClinicalUser & "DISCHARGESUMMARY.DS_SLNO) "
            sSql += "       AND (" & sClinicalUser & "DOSAGEMAST.DS_CODE(+) = " & sClinicalUser & "DISCHARGEMEDICINE.DS_CODE) "
            sSql += "       AND (MEDROUTE.MR_CODE(+) = " & sClinicalUser & "DISCHARGEMEDICINE.MR_CODE) "
            sSql += "       AND (MEDDESC.IT_CODE = " & sClinicalUser & "DISCHARGEMEDICINE.IT_CODE) "
            sSql += "       AND (" & sClinicalUser & "DISCHARGEMEDICINE.DSC_UNCODE = UOM.UN_CODE(+)) "
            sSql += "       AND (" & sClinicalUser & "DISCHARGESUMMARY.IP_NO = ?) "
            ' IpNo is bound before PtNo because the markers are positional. If() turns a Nothing
            ' argument into an empty string so a value is always bound.
            cn.Parameters.AddWithValue("IpNo", If(IpNo, ""))
            sSql += "       AND (" & sClinicalUser & "DISCHARGESUMMARY.PT_NO = ?) "
            cn.Parameters.AddWithValue("Ptno", If(Ptno, ""))
            ' A nonzero Dsslno, or sEntry "E" even with Dsslno 0, narrows the query to one
            ' summary. For example, (0, "") returns medicines of all summaries, while (0, "E")
            ' filters on ds_slno = 0. The Long is inlined as a literal, so it adds no marker.
            If Dsslno <> 0 Or sEntry = "E" Then
                sSql += "       AND  (" & sClinicalUser & "DISCHARGESUMMARY.ds_slno = " & Dsslno & ") "
            End If
            sSql += "  order by DISCHARGEMEDICINE.DSN_ORDER"
            cn.CommandText = sSql
            Dim dtMedicine As New DataTable
            ' The reader is fully loaded and closed before the loop because the same command
            ' object is reused for the per-row queries.
            Using dr As OleDbDataReader = cn.ExecuteReader
                dtMedicine.Load(dr)
                dr.Close()
            End Using
            Dim dtNew As New DataTable
            ' Copy keeps the schema and rows. The three columns added afterwards default to String
            ' type, so Billed and Cancelled end up holding "1" or "0" text.
            dtNew = dtMedicine.Copy
            dtNew.Columns.Add("DR_SLNO")
            dtNew.Columns.Add("Billed")
            dtNew.Columns.Add("Cancelled")
            Dim iPos As Integer = 1
            ' Parameters are cleared on each pass because the command is reused. The lookup
            ' matches the item code, IP number and discharge serial of the current row.
            For Each row As DataRow In dtNew.Rows
                cn.Parameters.Clear()
                sSql = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY,A.DR_SLNO,B.DRN_ORDER FROM PATDRGREQMST A, PATDRGREQDET B "
                sSql += " where A.DR_SLNO=B.DR_SLNO AND IT_CODE=?"
                cn.Parameters.AddWithValue("ItemCode", row("ItemCode"))
                sSql += "and A.IP_NO =? AND DRN_DSSLNO=?"
                cn.Parameters.AddWithValue("IpNo", row("IP_NO"))
                cn.Parameters.AddWithValue("DsSlno", row("DS_SLNO"))
                cn.CommandText = sSql
                Using dr As OleDbDataReader = cn.ExecuteReader
                    If dr.HasRows Then
                        ' Only the first matching request row is read, and the query has no ORDER
                        ' BY, so with several matches the database's row order decides. For
                        ' example, sale quantity 2 and cancel quantity 0 give Billed 1 and
                        ' Cancelled 0.
                        dr.Read()
                        ' Both quantities are NVL'd to 0 in the query, so these late-bound
                        ' comparisons never see DBNull.
                        If dr.GetValue(1) > 0 Then
                            row("Billed") = 1
                        Else
                            row("Billed") = 0
                        End If
                        If dr.GetValue(2) > 0 Then
                            row("Cancelled") = 1
                        Else
                            row("Cancelled") = 0
                        End If
                        ' With no matching request, DR_SLNO stays DBNull while Billed and
                        ' Cancelled are set to 0.
                        row("DR_SLNO") = dr.GetValue(4)
                    Else
                        row("Billed") = 0
                        row("Cancelled") = 0
                    End If
                End Using
                iPos += 1
            Next
            ' The read-only transaction is committed and the connection closed before returning.
            ' Finally then disposes both.
            trns.Commit()
            cnApp.Close()
            Return dtNew
        Catch ex As Exception
            trns.Rollback()
            ' The log text combines the declaring type, method name, exception message and request
            ' RawUrl. This depends on HttpContext.Current being available, as in a web request.
            Dis.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Dispose()
            cnApp.Dispose()
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns lab results (testresult) and radiology results (scanresult) for one patient as a
    ''' single UNION ALL table, sorted by collection or scan date and then by description. DisType
    ''' "C" limits rows to IpNo. "P" limits them to the fromDate–ToDate day range, and any other
    ''' value applies neither limit. _Dsslno outer-joins the investigations already saved for that
    ''' summary, so SavedPdcode and DIC_IMPInvgst are null for results not yet saved.
    ''' </summary>
    Public Function GetDischargeInvestigation(ByVal IpNo As String, ByVal Ptno As String, ByVal DisType As String, Optional ByVal fromDate As DateTime = Nothing, Optional ByVal ToDate As DateTime = Nothing, Optional ByVal DoCode As String = "", Optional ByVal _Dsslno As String = "") As DataTable

        Dim Dis As New AppSettings
        Dim dt As New DataTable
        Dim cn As New OleDbCommand, trns As OleDbTransaction
        Dim cnApp As New OleDbConnection
        Dim sSql As String = ""
        ' Setup here is inside Try, unlike in the medicine method, so a failed open returns
        ' Nothing. trns can then still be Nothing, which the rollback check relies on.
        Try
            sClinicalUser = Dis.GetClinicalUser()
            cnApp.ConnectionString = Dis.GetConnectionString()
            cnApp.Open()

            cn.Connection = cnApp
            trns = cnApp.BeginTransaction
            cn.Transaction = trns

            sSql = "select testresult.bmd_coll,testresult.bmc_slno,testresult.bmc_cnt,testresult.pd_code,testresult.TSC_PDCODESUB,  "
            sSql += " testresult.TGN_NO,b.PDC_REPTYPE, b.PG_CODE , prodescription.PG_CODE  PG_CODE_TestGroup , b.pdn_order,c.pgc_desc ,d.pgc_desc PGC_DESC_TESTGROUP, "
            sSql += " e.TSC_PDCODESUB SavedPdcode, e.DIC_IMPInvgst DIC_IMPInvgst,'LAB' TestType,  "

            ' For a String, comparing with Nothing treats Nothing as empty text, so both Nothing
            ' and "" take the Else branch. With a doctor code, a subquery reads that doctor's
            ' pharmacy setting for the session's HOCODE. 'Y' shows the CPT description and falls
            ' back to the plain description when the CPT one is null.
            If DoCode <> Nothing Then
                sSql += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                ' Each DECODE subquery adds its own DoCode/HoCode pair in marker order. With
                ' DoCode given, the full statement binds four such pairs.
                cn.Parameters.AddWithValue("DoCode", DoCode)
                sSql += " AND PHC_MHCODE =?),'Y',nvl(prodescription.pdc_cptdesc,prodescription.pdc_desc),prodescription.pdc_desc) pdc_desc,"
                cn.Parameters.AddWithValue("HoCode", If(HttpContext.Current.Session("HOCODE"), ""))
            Else
                sSql += "   prodescription.pdc_desc,"
            End If

            If DoCode <> Nothing Then
                sSql += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                cn.Parameters.AddWithValue("DoCode", DoCode)
                sSql += " AND PHC_MHCODE =?),'Y',nvl(b.pdc_cptdesc,b.pdc_desc ), b.pdc_desc ) subdesc"
                cn.Parameters.AddWithValue("HoCode", If(HttpContext.Current.Session("HOCODE"), ""))
            Else
                sSql += "   b.pdc_desc subdesc"
            End If
            sSql += " from testresult , prodescription, prodescription b,progroup c, progroup d," & sClinicalUser & "DISCHARGEINVGST e  where "
            ' Only lab results whose checked flag is 'Y' or 'P' and whose entered flag is 'Y' are
            ' offered.
            sSql += " testresult.TSC_CHECKED in ( 'Y','P') and testresult.tsc_entered = 'Y'  and pt_no=? "
            cn.Parameters.AddWithValue("Ptno", If(Ptno, ""))
            sSql += " and testresult.pd_code=prodescription.pd_code  and testresult.tsc_pdcodesub = b.pd_code and b.PG_CODE=c.PG_CODE   and prodescription.PG_CODE=d.PG_CODE"

            ' Outer-joining on serial, count and sub-code keeps every lab sub-test row whether or
            ' not it was saved to the discharge investigation table.
            sSql += " and e.bmc_slno(+) =testresult.bmc_slno and E.BMC_CNT(+)=testresult.bmc_cnt and e.TSC_PDCODESUB(+)=testresult.TSC_PDCODESUB "

            If DisType = "C" Then
                sSql += " and ip_no=? "
                cn.Parameters.AddWithValue("IpNo", If(IpNo, ""))
            End If
            If DisType = "P" Then
                ' Dates are inlined as invariant-culture dd/MM/yyyy literals, running from
                ' 00:00:00 on fromDate to 23:59:59 on ToDate. Equal from and to dates therefore
                ' cover that whole day.
                sSql += " AND testresult.bmd_coll between  to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                sSql += " to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' Placing the summary serial in the outer-join condition limits which saved rows match
            ' without dropping unsaved results.
            sSql += " AND e.ds_slno(+)       =? "
            cn.Parameters.AddWithValue("DsSlno", If(_Dsslno, ""))
            ' The radiology branch must return the same number of columns, in the same order and
            ' with compatible types, as the lab branch. That is why constants fill TGN_NO and
            ' PDC_REPTYPE and one group code fills both group columns.
            sSql += " UNION ALL "
            sSql += "SELECT scanresult.SCAN_DATE bmd_coll,scanresult.bmc_slno,scanresult.bmc_cnt,scanresult.PD_CODE , scanresult.TSC_PDCODESUB,"
            sSql += "0 TGN_NO,'' PDC_REPTYPE,PROGROUP.PG_CODE PG_CODE,PROGROUP.PG_CODE PG_CODE_TestGroup,prodescription.Pdn_order, PROGROUP.PGC_DESC,PROGROUP.pgc_desc PGC_DESC_TESTGROUP, "
            sSql += "e.PD_CODE SavedPdcode,e.DIC_IMPInvgst DIC_IMPInvgst,'RADIOLOGY' TestType,"

            If DoCode <> Nothing Then
                sSql += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                cn.Parameters.AddWithValue("DoCode", DoCode)
                ' In the radiology branch the 'Y' setting selects pdc_cptdesc directly, with no
                ' NVL fallback to the plain description.
                sSql += " AND PHC_MHCODE =?),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) pdc_desc,"
                cn.Parameters.AddWithValue("HoCode", If(HttpContext.Current.Session("HOCODE"), ""))
            Else
                sSql += "   prodescription.pdc_desc,"
            End If

            If DoCode <> Nothing Then
                sSql += " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                cn.Parameters.AddWithValue("DoCode", DoCode)
                sSql += " AND PHC_MHCODE =?),'Y',prodescription.pdc_cptdesc, prodescription.pdc_desc ) subdesc"
                cn.Parameters.AddWithValue("HoCode", If(HttpContext.Current.Session("HOCODE"), ""))
            Else
                sSql += "   prodescription.pdc_desc subdesc"
            End If

            sSql += " From scanresult, PRODESCRIPTION, PROGROUP," & sClinicalUser & "DISCHARGEINVGST_RAD e "
            sSql += " Where scanresult.PD_CODE = PRODESCRIPTION.PD_CODE AND PRODESCRIPTION.PG_CODE=PROGROUP.PG_CODE "
            ' Only whole scans, those with no sub-code, that are both checked and entered are
            ' included.
            sSql += " AND SCANRESULT.TSC_PDCODESUB is null AND scanresult.SCAN_CHECKED= 'Y' AND scanresult.SCAN_ENTERED = 'Y' "
            sSql += " AND scanresult.pt_no=? "
            cn.Parameters.AddWithValue("Ptno", If(Ptno, ""))
            ' Saved radiology selections are matched on serial and procedure code against the
            ' separate DISCHARGEINVGST_RAD table.
            sSql += " and e.bmc_slno(+) =scanresult.bmc_slno and e.PD_CODE(+)=scanresult.PD_CODE "
            If DisType = "C" Then
                sSql += " and ip_no=? "
                cn.Parameters.AddWithValue("IpNo", If(IpNo, ""))
            End If
            If DisType = "P" Then
                sSql += "AND scanresult.SCAN_DATE between  to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                sSql += "to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            sSql += " AND e.ds_slno(+)       =?"
            cn.Parameters.AddWithValue("DsSlno", If(_Dsslno, ""))
            ' This ORDER BY applies to the whole union and uses the column names of the lab
            ' branch.
            sSql += " order by bmd_coll, pdc_Desc"

            cn.CommandText = sSql
            Using dr As OleDbDataReader = cn.ExecuteReader
                dt.Load(dr)
            End Using
            cnApp.Close()
            Return (dt)
        Catch ex As Exception
            If trns IsNot Nothing Then trns.Rollback()
            Dis.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Dispose()
            cnApp.Dispose()
        End Try

    End Function

End Class
