' Reads pharmacy data from an Oracle database over OLE DB. It returns sticker rows for the
' medicines dispensed on one or more bills, a count of the dispensed lines on a bill, the active
' cancellation reasons, and a patient's lab and pharmacy bills within a date range. Each public
' method opens its own connection from the AppSettings connection string, builds the SQL text, and
' loads the rows into a DataTable or reads a scalar. The command and connection are disposed in
' Finally. On failure each method logs the exception through SaveTextToFile and returns Nothing or
' 0 rather than throwing, so callers must test the result instead of catching. AddInListParameters
' turns a comma-separated bill list into positional placeholders, and those placeholders must line
' up with the parameters it adds to the same command.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml.Serialization
Imports Cylaza.Sysatro.CAS.Core.PharmacyBE

Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Builds one row per dispensed medicine line on the given bills, with doctor, dosage, route,
    ''' duration and patient name. For bill type "IP" it first runs a query that joins the clinical
    ''' user's IPMEDICINEPRESC, dosage and remark tables and takes batch and expiry from pbilldetl.
    ''' If that query finds nothing, it prepares a fallback query without those clinical tables. Any
    ''' other bill type gets the outpatient query. Whichever query is still pending is run in the
    ''' shared block after the If. Returns Nothing if anything throws.
    ''' </summary>
    Public Function GetMedicinePrescriptionSticker(ByVal sBmcSlno As String, ByVal sBillType As String) As DataTable
        Dim objDataAccess As New AppSettings
        Dim dtResult As DataTable
        Dim cnnection As New System.Data.OleDb.OleDbConnection
        Dim cmdTask As New System.Data.OleDb.OleDbCommand
        dtResult = New DataTable
        Dim query As String = ""
        Dim clinicalUser As String = ""
        Try
            cnnection.ConnectionString = objDataAccess.GetConnectionString
            cnnection.Open()
            cmdTask.Connection = cnnection
            ' clinicalUser is pasted directly in front of table names with no separator added, so
            ' it must already form a valid prefix for those names, or be empty.
            clinicalUser = objDataAccess.GetClinicalUser
            ' The parameters are attached to cmdTask once, and every query built below reuses
            ' them, because each query contains exactly one IN list. The placeholders are
            ' positional, so their order is the order the values appear in sBmcSlno.
            Dim bmcSlnoList As String = AddInListParameters(cmdTask, sBmcSlno)
            ' A Nothing bill type throws on Trim, which lands in the Catch, so the method returns
            ' Nothing.
            If sBillType.Trim() = "IP" Then
                query &= "   SELECT Doctor.Do_Code,"
                query &= "   Doctor.Doc_Name,"
                query &= "   Patdrgreqmst.Drd_Date,"
                query &= "   Meddesc.Itc_Desc,"
                query &= "   medgencomb.cmc_desc,"
                query &= "   Patdrgreqdet.Vsc_Strength Strength,"
                query &= "   Patdrgreqdet.Vsn_Qty Dosage,"
                query &= "   Uom.UNC_ALIAS Uom,"
                query &= "   Patdrgreqdet.Dosage Frequency,"
                query &= "   Medroute.Mr_Desc Route,"
                query &= "   Patdrgreqdet.Remarks Remarks,"
                query &= "   Patdrgreqdet.Drn_Qty Reqqty,"
                query &= "   Patdrgreqdet.It_Code,"
                ' Duration text is the day count followed by a unit word chosen by Period_Type.
                ' Days 5 with type 'W' gives "5 Weeks". A null count with an unknown or null type
                ' gives "0 Days", because DECODE falls back to ' Days'.
                query &= "   NVL(Patdrgreqdet.Days,'0')"
                query &= "   || DECODE (Patdrgreqdet.Period_Type, 'H', ' Hours', 'D', ' Days', 'W', ' Weeks', 'M', ' Months', 'Y', ' Years', 'T', ' To be continued', ' Days') Days,"
                query &= "   Patdrgreqmst.Vsc_Slno,"
                query &= "   Patdrgreqmst.Dr_Slno,"
                query &= "   Patdrgreqmst.Ins_Slno,"
                query &= "   PATOTHERADVREQ.PTC_OTHERADV,"
                query &= "   Patdrgreqmst.PT_No PatId,"
                query &= "   DSC_DOSAGEREGLANG,"
                ' Expiry is formatted as dd/mm/yyyy text inside SQL, so callers receive a string
                ' rather than a date.
                query &= "   RMC_REMARKREGLANG,salutation.sac_alias || ' ' || patient.ptc_ptname PatientName,to_char(ITD_EXPDATE,'dd/mm/yyyy') ITD_EXPDATE ,ITC_BATCHNO "
                query &= " FROM Patdrgreqdet,"
                query &= "   Meddesc,"
                query &= "   Patdrgreqmst,"
                query &= "   Uom,"
                query &= "   Medroute,"
                query &= "   Doctor,"
                query &= "   medgencomb,"
                query &= "   PATOTHERADVREQ,PATDRGBILLDET,"
                ' The inpatient prescription table is aliased OPMEDICINEPRESC so the join
                ' conditions below read the same as in the outpatient query.
                query &= "   " & clinicalUser & "IPMEDICINEPRESC OPMEDICINEPRESC,"
                query &= "   " & clinicalUser & "Dosagemast,"
                query &= "   " & clinicalUser & "Remarks,PATIENT,salutation,pbilldetl "
                query &= " WHERE PATDRGBILLDET.bmc_slno       IN (" & bmcSlnoList & ")"
                ' Only lines that were actually sold are kept. A null sale quantity counts as 0
                ' and is excluded.
                query &= " AND NVL(PATDRGBILLDET.DRN_SALEQTY,0)>0"
                query &= " AND Patdrgreqmst.Do_Code           = Doctor.Do_Code"
                query &= " AND Patdrgreqmst.Dr_Slno           = Patdrgreqdet.Dr_Slno"
                query &= " AND Patdrgreqmst.Dr_Slno           = PATDRGBILLDET.Dr_Slno"
                ' pbilldetl is matched on both bill and item, so each sold line picks up the batch
                ' and expiry recorded for that item on that bill.
                query &= " and pbilldetl.bmc_slno= PATDRGBILLDET.bmc_slno and pbilldetl.it_code= PATDRGBILLDET.it_code "
                query &= " AND Patdrgreqmst.pt_no             = patient.pt_no"
                ' The (+) marks Oracle outer joins, so a patient without a salutation is still
                ' returned. Oracle treats the null alias as empty when concatenating, giving a
                ' PatientName such as " NAME" with a leading space.
                query &= " AND patient.sa_code                = salutation.sa_code(+) "
                query &= " AND PATDRGBILLDET.It_Code          = Patdrgreqdet.It_Code"
                query &= " AND Meddesc.It_Code                = Patdrgreqdet.It_Code"
                query &= " AND Patdrgreqdet.Un_Code           = Uom.Un_Code(+)"
                query &= " AND meddesc.cm_code                = medgencomb.cm_code(+)"
                query &= " AND Patdrgreqdet.Mr_Code           = Medroute.Mr_Code(+)"
                query &= " AND Patdrgreqmst.Dr_Slno           = PATOTHERADVREQ.Dr_Slno(+)"
                ' For inpatients the request's ip_no is matched against the prescription's
                ' vsc_slno, whereas the outpatient query matches vsc_slno to vsc_slno.
                query &= " AND Patdrgreqmst.ip_no       = OPMEDICINEPRESC.vsc_slno"
                query &= " AND Patdrgreqmst.do_code        = OPMEDICINEPRESC.do_code"
                query &= " AND Patdrgreqdet.it_code        = OPMEDICINEPRESC.it_code"
                ' Only items flagged as medicine are kept, and a null flag counts as 'N'. The
                ' outpatient query has no such filter.
                query &= " AND OPMEDICINEPRESC.DS_CODE        = Dosagemast.ds_code(+) and nvl(meddesc.itc_medicine,'N')='Y' "
                query &= " AND OPMEDICINEPRESC.RM_CODE        = Remarks.rm_code(+)"
                ' Rows are grouped by doctor, then request date, then the line order within a
                ' request, which sets the sticker order.
                query &= " ORDER BY Doctor.Do_Code,"
                query &= "   Patdrgreqmst.Drd_Date,"
                query &= "   Patdrgreqdet.Drn_Order"
                cmdTask.CommandText = query
                ' The first inpatient query runs immediately, because the shared execution block
                ' below only runs when dtResult is still empty.
                Using oReader1 As System.Data.OleDb.OleDbDataReader = cmdTask.ExecuteReader()
                    dtResult.Load(oReader1)
                End Using
                ' The inner joins to the clinical prescription tables drop a line that has no
                ' matching prescription record, so an empty result leads to this broader query. It
                ' keeps every other condition, including the medicine filter.
                If dtResult.Rows.Count = 0 Then
                    query = "   SELECT Doctor.Do_Code,"
                    query &= "   Doctor.Doc_Name,"
                    query &= "   Patdrgreqmst.Drd_Date,"
                    query &= "   Meddesc.Itc_Desc,"
                    query &= "   medgencomb.cmc_desc,"
                    query &= "   Patdrgreqdet.Vsc_Strength Strength,"
                    query &= "   Patdrgreqdet.Vsn_Qty Dosage,"
                    query &= "   Uom.UNC_ALIAS Uom,"
                    query &= "   Patdrgreqdet.Dosage Frequency,"
                    query &= "   Medroute.Mr_Desc Route,"
                    query &= "   Patdrgreqdet.Remarks Remarks,"
                    query &= "   Patdrgreqdet.Drn_Qty Reqqty,"
                    query &= "   Patdrgreqdet.It_Code,"
                    query &= "   NVL(Patdrgreqdet.Days,'0')"
                    query &= "   || DECODE (Patdrgreqdet.Period_Type, 'H', ' Hours', 'D', ' Days', 'W', ' Weeks', 'M', ' Months', 'Y', ' Years', 'T', ' To be continued', ' Days') Days,"
                    query &= "   Patdrgreqmst.Vsc_Slno,"
                    query &= "   Patdrgreqmst.Dr_Slno,"
                    query &= "   Patdrgreqmst.Ins_Slno,"
                    query &= "   PATOTHERADVREQ.PTC_OTHERADV,"
                    query &= "   Patdrgreqmst.PT_No PatId,"
                    ' Null placeholders (Oracle treats '' as NULL) keep the column names and count
                    ' identical to the first query, so callers reading columns by name work with
                    ' either result.
                    query &= "   '' DSC_DOSAGEREGLANG,"
                    query &= "   '' RMC_REMARKREGLANG,salutation.sac_alias || ' ' || patient.ptc_ptname PatientName,to_char(ITD_EXPDATE,'dd/mm/yyyy') ITD_EXPDATE ,ITC_BATCHNO "
                    query &= " FROM Patdrgreqdet,"
                    query &= "   Meddesc,"
                    query &= "   Patdrgreqmst,"
                    query &= "   Uom,"
                    query &= "   Medroute,"
                    query &= "   Doctor,"
                    query &= "   medgencomb,"
                    query &= "   PATOTHERADVREQ,PATDRGBILLDET,"
                    ' This FROM list omits the clinical-schema tables, so the fallback does not
                    ' depend on clinicalUser.
                    query &= "   PATIENT,salutation,pbilldetl "
                    query &= " WHERE PATDRGBILLDET.bmc_slno       IN (" & bmcSlnoList & ")"
                    query &= " AND NVL(PATDRGBILLDET.DRN_SALEQTY,0)>0"
                    query &= " AND Patdrgreqmst.Do_Code           = Doctor.Do_Code"
                    query &= " AND Patdrgreqmst.Dr_Slno           = Patdrgreqdet.Dr_Slno"
                    query &= " AND Patdrgreqmst.Dr_Slno           = PATDRGBILLDET.Dr_Slno"
                    query &= " and pbilldetl.bmc_slno= PATDRGBILLDET.bmc_slno and pbilldetl.it_code= PATDRGBILLDET.it_code "
                    query &= " AND Patdrgreqmst.pt_no             = patient.pt_no"
                    query &= " AND patient.sa_code                = salutation.sa_code(+) "
                    query &= " AND PATDRGBILLDET.It_Code          = Patdrgreqdet.It_Code"
                    query &= " AND Meddesc.It_Code                = Patdrgreqdet.It_Code"
                    query &= " AND Patdrgreqdet.Un_Code           = Uom.Un_Code(+)"
                    query &= " AND meddesc.cm_code                = medgencomb.cm_code(+)"
                    query &= " AND Patdrgreqdet.Mr_Code           = Medroute.Mr_Code(+)"
                    query &= " AND Patdrgreqmst.Dr_Slno           = PATOTHERADVREQ.Dr_Slno(+)"
                    query &= " and nvl(meddesc.itc_medicine,'N')='Y' "
                    query &= " ORDER BY Doctor.Do_Code,"
                    query &= "   Patdrgreqmst.Drd_Date,"
                    query &= "   Patdrgreqdet.Drn_Order"
                End If
            Else
                ' In this branch query is still empty, so appending starts a fresh statement.
                query &= "   SELECT Doctor.Do_Code,"
                query &= "   Doctor.Doc_Name,"
                query &= "   Patdrgreqmst.Drd_Date,"
                query &= "   Meddesc.Itc_Desc,"
                query &= "   medgencomb.cmc_desc,"
                query &= "   Patdrgreqdet.Vsc_Strength Strength,"
                query &= "   Patdrgreqdet.Vsn_Qty Dosage,"
                query &= "   Uom.UNC_ALIAS Uom,"
                query &= "   Patdrgreqdet.Dosage Frequency,"
                query &= "   Medroute.Mr_Desc Route,"
                query &= "   Patdrgreqdet.Remarks Remarks,"
                query &= "   Patdrgreqdet.Drn_Qty Reqqty,"
                query &= "   Patdrgreqdet.It_Code,"
                query &= "   NVL(Patdrgreqdet.Days,'0')"
                query &= "   || DECODE (Patdrgreqdet.Period_Type, 'H', ' Hours', 'D', ' Days', 'W', ' Weeks', 'M', ' Months', 'Y', ' Years', 'T', ' To be continued', ' Days') Days,"
                query &= "   Patdrgreqmst.Vsc_Slno,"
                query &= "   Patdrgreqmst.Dr_Slno,"
                query &= "   Patdrgreqmst.Ins_Slno,"
                query &= "   PATOTHERADVREQ.PTC_OTHERADV,"
                query &= "   Patdrgreqmst.PT_No PatId,"
                query &= "   DSC_DOSAGEREGLANG,"
                ' Expiry and batch come back as empty columns here, because no pbilldetl join
                ' exists to supply them. The shape still matches the inpatient result.
                query &= "   RMC_REMARKREGLANG,salutation.sac_alias || ' ' || patient.ptc_ptname PatientName,'' ITD_EXPDATE ,'' ITC_BATCHNO"
                query &= " FROM Patdrgreqdet,"
                query &= "   Meddesc,"
                query &= "   Patdrgreqmst,"
                query &= "   Uom,"
                query &= "   Medroute,"
                query &= "   Doctor,"
                query &= "   medgencomb,"
                query &= "   PATOTHERADVREQ,PATDRGBILLDET,"
                query &= "   " & clinicalUser & "OPMEDICINEPRESC,"
                query &= "   " & clinicalUser & "Dosagemast,"
                query &= "   " & clinicalUser & "Remarks,PATIENT,salutation "
                query &= " WHERE PATDRGBILLDET.bmc_slno       IN (" & bmcSlnoList & ")"
                query &= " AND NVL(PATDRGBILLDET.DRN_SALEQTY,0)>0"
                query &= " AND Patdrgreqmst.Do_Code           = Doctor.Do_Code"
                query &= " AND Patdrgreqmst.Dr_Slno           = Patdrgreqdet.Dr_Slno"
                query &= " AND Patdrgreqmst.Dr_Slno           = PATDRGBILLDET.Dr_Slno"
                query &= " AND Patdrgreqmst.pt_no             = patient.pt_no"
                query &= " AND patient.sa_code                = salutation.sa_code(+) "
                query &= " AND PATDRGBILLDET.It_Code          = Patdrgreqdet.It_Code"
                query &= " AND Meddesc.It_Code                = Patdrgreqdet.It_Code"
                query &= " AND Patdrgreqdet.Un_Code           = Uom.Un_Code(+)"
                query &= " AND meddesc.cm_code                = medgencomb.cm_code(+)"
                query &= " AND Patdrgreqdet.Mr_Code           = Medroute.Mr_Code(+)"
                query &= " AND Patdrgreqmst.Dr_Slno           = PATOTHERADVREQ.Dr_Slno(+)"
                ' Outpatient requests are matched to prescriptions by visit serial, together with
                ' doctor and item below.
                query &= " AND Patdrgreqmst.vsc_slno       = OPMEDICINEPRESC.vsc_slno"
                query &= " AND Patdrgreqmst.do_code        = OPMEDICINEPRESC.do_code"
                query &= " AND Patdrgreqdet.it_code        = OPMEDICINEPRESC.it_code"
                query &= " AND OPMEDICINEPRESC.DS_CODE        = Dosagemast.ds_code(+)"
                query &= " AND OPMEDICINEPRESC.RM_CODE        = Remarks.rm_code(+)"
                query &= " ORDER BY Doctor.Do_Code,"
                query &= "   Patdrgreqmst.Drd_Date,"
                query &= "   Patdrgreqdet.Drn_Order"
            End If
            ' This block runs the inpatient fallback when the first inpatient query returned no
            ' rows, and always runs the outpatient query. When the first inpatient query did
            ' return rows, the fallback text was never built and this is skipped. If the fallback
            ' also finds nothing, an empty table is returned.
            If dtResult.Rows.Count = 0 Then
                cmdTask.CommandText = query
                Using oReader2 As System.Data.OleDb.OleDbDataReader = cmdTask.ExecuteReader()
                    dtResult.Load(oReader2)
                End Using
            End If
            ' Closing here is followed by Dispose in Finally, which also releases the connection
            ' on the error path.
            cnnection.Close()
            Return dtResult
        Catch ex As Exception
            ' Logs the class and method name, the message and the raw request URL, then returns
            ' Nothing to the caller.
            objDataAccess.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdTask.Dispose()
            cnnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits values on commas, trims each item, and removes one pair of surrounding single quotes,
    ''' turning doubled quotes inside into single ones. Empty items are skipped. One parameter is
    ''' added per remaining value, and the matching "?" list is returned. For example " 'B1'
    ''' ,B2,,'X''Y'" yields B1, B2 and X'Y with "?,?,?". Nothing or an empty string adds no
    ''' parameters and returns "".
    ''' </summary>
    Private Function AddInListParameters(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim placeholders As String = ""
        For Each item As String In If(values, "").Split(","c)
            Dim value As String = item.Trim()
            ' The length test stops a lone "'" from being treated as quoted, since Substring(1,
            ' -1) would throw on it.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            If value = "" Then Continue For
            ' OLE DB binds by position, so names only need to be unique. Using the current count
            ' as the suffix keeps them distinct even when the command already holds parameters.
            cmd.Parameters.AddWithValue("@bmc_slno" & cmd.Parameters.Count.ToString(CultureInfo.InvariantCulture), value)
            placeholders &= If(placeholders = "", "?", ",?")
        Next
        Return placeholders
    End Function

    ''' <summary>
    ''' Counts the sold lines (positive sale quantity) on one bill. A result of 0 means either no
    ''' such lines or a failure, because the Catch also returns 0.
    ''' </summary>
    Public Function CheckPharmacyPrescAvailable(ByVal sBmcSlno As String) As Integer
        Dim objDataAccess As New AppSettings
        Dim intResult As Integer
        Dim cnnection As New System.Data.OleDb.OleDbConnection
        Dim cmdTask As New System.Data.OleDb.OleDbCommand
        Dim query As String = ""
        Dim clinicalUser As String = ""
        Try
            cnnection.ConnectionString = objDataAccess.GetConnectionString
            cnnection.Open()
            cmdTask.Connection = cnnection
            clinicalUser = objDataAccess.GetClinicalUser
            query = "select count(dr_slno) from PATDRGBILLDET where PATDRGBILLDET.bmc_slno=? and nvl(PATDRGBILLDET.DRN_SALEQTY,0)>0 "
            cmdTask.CommandText = query
            ' A Nothing bill number is bound as "", which Oracle treats as NULL, so the equality
            ' matches nothing and the count is 0.
            cmdTask.Parameters.AddWithValue("@bmc_slno", If(sBmcSlno, ""))
            ' COUNT always yields one row, so ExecuteScalar returns a number here. CInt converts
            ' the numeric value the provider hands back.
            intResult = CInt(cmdTask.ExecuteScalar)
            cnnection.Close()
            Return intResult
        Catch ex As Exception
            objDataAccess.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmdTask.Dispose()
            cnnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code and description of every active cancellation reason, sorted by description.
    ''' Any non-empty sFrom narrows the list to type 'A'. VB compares Nothing as equal to "", so a
    ''' Nothing sFrom behaves like an empty one and returns every active reason.
    ''' </summary>
    Public Function GetDiscardReason(ByVal sFrom As String) As DataTable
        Dim objDataAccess As New AppSettings
        Dim cm As New System.Data.OleDb.OleDbCommand
        Dim cnnection As New System.Data.OleDb.OleDbConnection
        Dim dtResult As DataTable

        Dim sql As String = ""
        dtResult = New DataTable
        Try
            cnnection.ConnectionString = objDataAccess.GetConnectionString
            cnnection.Open()
            cm.Connection = cnnection


            sql += "Select Rs_Code,Rsc_Desc From Cancelreason "
            sql += "Where Rsc_Status = 'Y' "
            If sFrom <> "" Then
                sql += "And Rsc_Type = 'A' "
            End If
            sql += "Order By Rsc_Desc "

            cm.CommandText = sql
            Using oReader As OleDbDataReader = cm.ExecuteReader()
                dtResult.Load(oReader)
            End Using
            Return dtResult
        Catch ex As Exception
            objDataAccess.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cm.Dispose()
            cnnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists a patient's non-cancelled lab bills and pharmacy bills whose visit has VSC_FROM 'B'
    ''' and whose bill date falls in the given range. Each row carries a Typ label, bill number,
    ''' date, patient name and net total. Sorting by Typ puts all 'Lab Bill' rows before 'Pharmacy
    ''' Bill' rows, each group in date order.
    ''' </summary>
    Public Function GetPharmProcWithotVisit(ByVal PtNo As String, ByVal IssueFromDate As DateTime, ByVal IssueToDate As DateTime) As DataTable
        Dim objDatalayer As New AppSettings
        Dim cnDBCon As New OleDbConnection
        Dim PtCmd As New OleDbCommand
        Dim sSql As String = ""
        Dim dtResult As New DataTable
        Try
            cnDBCon.ConnectionString = objDatalayer.GetConnectionString
            cnDBCon.Open()
            PtCmd.Connection = cnDBCon
            sSql = "SELECT 'Lab Bill' Typ,BM_NO,BMD_DATE,BILLMAST.PT_NO, "
            sSql = sSql & "INITCAP(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || PTC_NAME) PTName,"
            ' The lab total is net minus refund, plus tax and cess, minus the tax and cess on
            ' non-cancelled refund rows. For example net 1000, refund 100, tax 50 and cess 10,
            ' with refund rows totalling tax 5 and cess 1, gives 900 + 60 - 6 = 954.
            sSql = sSql & "((NVL(BMN_NETAMT,0) - NVL(BMN_REFUND,0)) + NVL(BMN_TOTTAX,0) + NVL(BMN_TOTCESS,0) - NVL( (select sum(nvl(RFN_TOTTAX,0) + nvl(RFN_TOTCESS,0))  from refundbilldetl " & _
                " where refundbilldetl.RFC_CANCEL= 'N'  and refundbilldetl.bmc_slno=BILLMAST.bmc_slno) ,0))TOTAMT   "
            sSql = sSql & " FROM BILLMAST,VISITKEY,SALUTATION "
            sSql = sSql & " WHERE BILLMAST.vsc_slno = VISITKEY.vsc_slno "
            sSql = sSql & " AND SALUTATION.sa_code(+) = BILLMAST.SA_CODE "
            sSql = sSql & " AND VSC_FROM ='B' "
            sSql = sSql & " AND NVL(BMC_CANCEL,'N') ='N' "
            sSql = sSql & " AND BILLMAST.PT_NO  =? "

            ' Dates are written into the SQL as dd/MM/yyyy text with the invariant culture and
            ' parsed back with the matching mask. TRUNC drops the time of day, so a bill at any
            ' time on the to-date is included and the time parts of both arguments are ignored.
            sSql = sSql & " AND TRUNC(BILLMAST.BMD_DATE)  >= to_date( '" & IssueFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')  and "
            sSql = sSql & " trunc(BILLMAST.BMD_DATE) <= to_date( '" & IssueToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "

            sSql = sSql & " UNION ALL "

            sSql = sSql & " SELECT 'Pharmacy Bill' Typ,BM_NO,BMD_DATE,PBILLMAST.PT_NO, "
            sSql = sSql & " INITCAP(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || HOC_PTNAME) PTName,"
            ' The pharmacy total is net minus medicine returns, plus charged and credited sale tax
            ' and cess, minus the tax and cess on non-cancelled return rows. For example net 500,
            ' returns 50, tax 20 + 10 and cess 2 + 1, with returns carrying 4 in tax and cess,
            ' gives 450 + 33 - 4 = 479.
            sSql = sSql & "((NVL(BMN_NETAMT,0) - NVL(BMN_MRETAMT,0)) + NVL(BMN_SALETAXCH,0) + NVL(BMN_SALETAXCR,0)+ NVL(BMN_CESSCH,0) + NVL(BMN_CESSCR,0)) - NVL( (select sum(nvl(MRN_SALETAX,0) + nvl(MRN_CESS,0))  from mretdetl " & _
                " where mretdetl.MRC_CANCEL= 'N'  and mretdetl.bmc_slno=PBILLMAST.bmc_slno) ,0)TOTAMT"
            sSql = sSql & " FROM PBILLMAST, VISITKEY, SALUTATION "
            sSql = sSql & " WHERE PBILLMAST.vsc_slno = VISITKEY.vsc_slno"
            sSql = sSql & " AND SALUTATION.sa_code(+) = PBILLMAST.SA_CODE"
            sSql = sSql & " AND VSC_FROM ='B' AND NVL(BMC_CANCEL,'N') ='N'"
            sSql = sSql & " AND PBILLMAST.PT_NO  =?"

            sSql = sSql & " AND TRUNC(PBILLMAST.BMD_DATE)  >= to_date( '" & IssueFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')  and "
            sSql = sSql & " trunc(PBILLMAST.BMD_DATE) <= to_date( '" & IssueToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "

            sSql = sSql & " ORDER BY Typ,BMD_DATE "

            PtCmd.CommandText = sSql
            ' There are two positional parameters, one for each "?" in the UNION: the lab half
            ' comes first, then the pharmacy half. Both take the same patient number, and a
            ' Nothing patient number is bound as "".
            PtCmd.Parameters.AddWithValue("@PtNoLab", If(PtNo, ""))
            PtCmd.Parameters.AddWithValue("@PtNoPharmacy", If(PtNo, ""))

            Using PtCmdReader As OleDbDataReader = PtCmd.ExecuteReader()
                dtResult.Load(PtCmdReader)
            End Using
            Return dtResult
        Catch ex As Exception
            objDatalayer.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            PtCmd.Dispose()
            cnDBCon.Dispose()
        End Try
    End Function
End Class
