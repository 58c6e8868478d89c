' Reads and writes billing data for a hospital system through OleDb, one independent method per
' task: a refund report built from five unioned branches, finding or creating a procedure master
' code, reading a hospital's default doctor settings, asking the database for a lab bill token,
' and checking whether a procedure belongs to the hospital's lab outlet. Each method opens its own
' connection from AppSettings.GetConnectionString, runs its statements, and disposes the command
' and connection in Finally, so no state is shared between calls. Placeholders are positional "?"
' markers, so parameters must be added in the exact order they appear in the SQL. On any exception
' a method logs through SaveTextToFile and returns a fallback value instead of throwing.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports FentaVo.Mediware.CAS.Core
Imports FentaVo.Mediware.CAS.SqlDataLayer
Imports System.Data.OleDb

Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns refund lines for the given hospital and date range, limited to doctors whose
    ''' department is mapped to sVendor. One SQL string unions five branches: Registration, two OP
    ''' branches, Billing and IP. Every branch yields the same columns in the same order: Type,
    ''' Pc_Code, Pcc_Desc, Grossamt, Taxamt, Billcredit, patient, speciality, doctor, visitNo,
    ''' billno and billdate. The outer select then filters the union by doctor. On failure the table
    ''' is returned as loaded so far, which may be empty.
    ''' </summary>
    Public Function GetSalesInvoceRefund(ByVal dFromdate As Date, ByVal dTodate As Date, ByVal sMhCode As String, ByVal sVendor As String) As DataTable
        Dim SQLConnect As New OleDb.OleDbConnection
        Dim cmdToExecute As New OleDb.OleDbCommand
        Dim ObjAppset As New AppSettings
        Dim dt As DataTable
        Dim query As String = ""
        dt = New DataTable
        Try
            SQLConnect.ConnectionString = ObjAppset.GetConnectionString
            SQLConnect.Open()
            cmdToExecute.Connection = SQLConnect


            ' The Registration branch covers refund receipts whose detail, product, patient and
            ' doctor come straight from Refundreceiptdetl. Grossamt adds net and discount, with
            ' Nvl turning nulls into 0; net 450 with discount 50 gives 500. Billcredit holds the
            ' net amount only when Rfc_Cacr is 'O', and otherwise 0.
            query = query & " select * from (Select 'Registration' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            query = query & " (Nvl(Refundreceiptdetl.Rpn_Netamt,0) + Nvl(Refundreceiptdetl.Rpn_Disamt,0) ) Grossamt,"
            query = query & " (Nvl(Refundreceiptdetl.Rfn_Tottax,0) ) Taxamt,"
            query = query & " (Decode(Refundreceiptmast.Rfc_Cacr,'O',Refundreceiptdetl.Rpn_Netamt,0) ) As Billcredit,"
            query = query & " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Refundreceiptmast.RPC_SLNO visitNo,Refundreceiptmast.RF_NO billno,Refundreceiptmast.RFD_DATE billdate "
            query = query & "             From Refundreceiptdetl, Refundreceiptmast, Prodescription, Progroup, Procategory, Faparam,doctor,speciality,patient "
            query = query & "             Where Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno "
            query = query & " And   Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code"
            query = query & " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            query = query & " And   Procategory.Pc_Code = Progroup.Pc_Code"
            query = query & " And   Refundreceiptmast.Mh_Code = Faparam.Mh_Code"
            query = query & " And   patient.pt_no = Refundreceiptdetl.pt_no"
            query = query & " And   Refundreceiptdetl.do_code = doctor.do_Code"
            query = query & " And   speciality.sp_Code = doctor.sp_Code"
            ' A null cancel flag counts as not cancelled; only 'C' excludes a refund.
            query = query & " And   Nvl(Refundreceiptmast.Rfc_Cancel,'N') <> 'C'"
            ' The Faparam flag for the refund's hospital decides which refund kinds are included.
            ' When Pac_Opipcrposting is 'N' or null, only 'C' and 'R' pass, so Billcredit above
            ' stays 0. When it is 'Y', 'I' and 'O' pass as well.
            query = query & " And   ((Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            query = query & " And   Refundreceiptmast.Rfc_Cacr In ('C','R'))"
            query = query & " Or    (Nvl(Faparam.Pac_Opipcrposting,'N') = 'Y'"
            query = query & " And   Refundreceiptmast.Rfc_Cacr In ('C','R','I','O')))"
            ' One placeholder binds one value, so this filter compares Mh_Code against a single
            ' hospital code.
            query = query & " And   Refundreceiptmast.Mh_Code In (?)"
            ' Dates are written into the SQL as text in invariant dd/MM/yyyy, so the server's
            ' culture cannot change the day and month order. The time part of each Date argument
            ' is dropped, and the range runs from the start of dFromdate to the last second of
            ' dTodate.
            query = query & " And   Refundreceiptdetl.Rfd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            query = query & " And   Refundreceiptdetl.Rfd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            ' This OP branch takes receipt refunds of kind 'O' and traces each one through
            ' Receiptdetl, matching both Rpc_Slno and Rpc_Cnt, back to its Opbillmast bill. It
            ' applies only when the posting flag is 'N' and the OP bill is 'C' or 'R', which is
            ' the case the Registration branch leaves out. Hospital and dates are tested on the OP
            ' bill rather than on the refund.
            query = query & "             Union All "
            query = query & " Select"
            query = query & " 'OP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            query = query & " (Nvl(Refundreceiptdetl.Rpn_Netamt,0) + Nvl(Refundreceiptdetl.Rpn_Disamt,0) ) Grossamt,"
            query = query & " (Nvl(Refundreceiptdetl.Rfn_Tottax,0) ) Taxamt,"
            query = query & " 0 Billcredit,"
            query = query & " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Refundreceiptmast.RPC_SLNO visitNo,Refundreceiptmast.RF_NO billno,Refundreceiptmast.RFD_DATE billdate "
            query = query & " From Refundreceiptdetl,Refundreceiptmast,Receiptdetl,Opbillmast,Prodescription,Progroup,Procategory,Faparam,doctor,speciality,patient "
            query = query & " Where Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno"
            query = query & " And   Refundreceiptdetl.Rpc_Cnt = Receiptdetl.Rpc_Cnt"
            query = query & " And   Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno"
            query = query & " And   Receiptdetl.Opc_Slno = Opbillmast.Opc_Slno"
            query = query & " And   Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code"
            query = query & " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            query = query & " And   Procategory.Pc_Code = Progroup.Pc_Code"
            query = query & " And   Opbillmast.Mh_Code = Faparam.Mh_Code"
            query = query & " And   patient.pt_no = Refundreceiptdetl.pt_no"
            query = query & " And   Refundreceiptdetl.do_code = doctor.do_Code"
            query = query & " And   speciality.sp_Code = doctor.sp_Code"
            query = query & " And   Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            query = query & " And   Refundreceiptmast.Rfc_Cacr In ('O')"
            query = query & " And   Opbillmast.Opc_Cacr In ('C','R')"
            ' Detail rows must be explicitly 'N' or null here, while the OP bill only has to be
            ' not 'C'.
            query = query & " And   Nvl(Refundreceiptdetl.Rfc_Cancel,'N') = 'N'"
            query = query & " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            query = query & " And   Opbillmast.Mh_Code In (?)"
            query = query & " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            query = query & " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            ' The Billing branch covers bill refunds joined to Billmast, and patient and doctor
            ' are read from Billmast. Taxamt also adds cess. The Decode has no default, so for
            ' kinds 'C' and 'R' Billcredit is NULL rather than 0. Hospital and dates come from the
            ' refund tables.
            query = query & " Union All"
            query = query & " Select"
            query = query & " 'Billing' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            query = query & " (Nvl(Refundbilldetl.Rfn_Netamt,0) + Nvl(Refundbilldetl.Rfn_Disamt,0) ) Grossamt,"
            query = query & " (Nvl(Refundbilldetl.Rfn_Tottax,0) + Nvl(Refundbilldetl.Rfn_Totcess,0) ) Taxamt,"
            query = query & " (Decode(Refundbillmast.Rfc_Cacr,'I',Nvl(Refundbilldetl.Rfn_Netamt,0),'O',Nvl(Refundbilldetl.Rfn_Netamt,0) ) ) Billcredit,"
            query = query & " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Refundbillmast.BMC_SLNO visitNo,Refundbillmast.RF_NO billno,Refundbillmast.RFD_DATE billdate "
            query = query & " From Refundbilldetl,Refundbillmast,Prodescription,Progroup,Procategory,Billmast,Faparam,doctor,speciality,patient "
            query = query & " Where Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno"
            query = query & " And   Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno"
            query = query & " And   Refundbilldetl.Pd_Code = Prodescription.Pd_Code"
            query = query & " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            query = query & " And   Procategory.Pc_Code = Progroup.Pc_Code"
            query = query & " And   Refundbillmast.Mh_Code = Faparam.Mh_Code"
            query = query & " And   patient.pt_no = Billmast.pt_no"
            query = query & " And   Billmast.do_code = doctor.do_Code"
            query = query & " And   speciality.sp_Code = doctor.sp_Code"
            query = query & " And   ((Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            query = query & " And   Refundbillmast.Rfc_Cacr In ('C','R'))"
            query = query & " Or    (Nvl(Faparam.Pac_Opipcrposting,'N') = 'Y'"
            query = query & " And   Refundbillmast.Rfc_Cacr In ('C','R','I','O')))"
            query = query & " And   Refundbillmast.Mh_Code In (?)"
            query = query & " And   Nvl(Refundbillmast.Rfc_Cancel,'N') <> 'C'"
            query = query & " And   Refundbilldetl.Rfd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            query = query & " And   Refundbilldetl.Rfd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            ' This OP branch handles bill refunds of kind 'O' whose bill lines, matched on
            ' Bmc_Slno and Bmc_Cnt through Billdetl, point to an Opbillmast bill of kind 'C' or
            ' 'R'. Patient, doctor, hospital and dates are all taken from that OP bill.
            query = query & " Union All"
            query = query & " Select"
            query = query & "  'OP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            query = query & " (Nvl(Refundbilldetl.Rfn_Netamt,0) + Nvl(Refundbilldetl.Rfn_Disamt,0) ) Grossamt,"
            query = query & " (Nvl(Refundbilldetl.Rfn_Tottax,0) + Nvl(Refundbilldetl.Rfn_Totcess,0) ) Taxamt,"
            query = query & " 0 Billcredit,"
            query = query & " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Refundbillmast.BMC_SLNO visitNo,Refundbillmast.RF_NO billno,Refundbillmast.RFD_DATE billdate "
            query = query & " From Refundbilldetl,Refundbillmast,Billdetl,Opbillmast,Prodescription,Progroup,Procategory,Faparam,doctor,speciality,patient "
            query = query & " Where Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno"
            query = query & " And   Billdetl.Opc_Slno = Opbillmast.Opc_Slno"
            query = query & " And   Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno"
            query = query & " And   Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt"
            query = query & " And   Refundbilldetl.Pd_Code = Prodescription.Pd_Code"
            query = query & " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            query = query & " And   Procategory.Pc_Code = Progroup.Pc_Code"
            query = query & " And   Opbillmast.Mh_Code = Faparam.Mh_Code"
            query = query & " And   patient.pt_no = Opbillmast.pt_no"
            query = query & " And   Opbillmast.do_code = doctor.do_Code"
            query = query & " And   speciality.sp_Code = doctor.sp_Code"
            query = query & " And   Refundbillmast.Rfc_Cacr In ('O')"
            query = query & " And   Opbillmast.Opc_Cacr In ('C','R')"
            query = query & " And   Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N'"
            query = query & " And   Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            query = query & " And   Nvl(Opbillmast.Opn_Cancel,'N') <> 'C'"
            query = query & " And   Opbillmast.Mh_Code In (?)"
            query = query & " And   Opbillmast.Opd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            query = query & " And   Opbillmast.Opd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            ' The IP branch handles bill refunds of kind 'I' whose Billmast links to a Disbillmast
            ' record of kind 'C' or 'R' that is not cancelled. Patient, doctor, hospital and the
            ' Dmd_Date range are taken from Disbillmast.
            query = query & " Union All"
            query = query & " Select"
            query = query & " 'IP' Type,Prodescription.Pd_Code Pc_Code,Prodescription.Pdc_Desc Pcc_Desc,"
            query = query & " (Nvl(Refundbilldetl.Rfn_Netamt,0) + Nvl(Refundbilldetl.Rfn_Disamt,0) ) Grossamt,"
            query = query & " (Nvl(Refundbilldetl.Rfn_Tottax,0) + Nvl(Refundbilldetl.Rfn_Totcess,0) ) Taxamt,"
            query = query & " 0 Billcredit,"
            query = query & " patient.ptc_ptname,patient.pt_no,speciality.spc_desc,doctor.doc_name,doctor.do_code,Refundbillmast.BMC_SLNO visitNo,Refundbillmast.RF_NO billno,Refundbillmast.RFD_DATE billdate "
            query = query & " From Billmast,Refundbilldetl,Refundbillmast,Disbillmast,Prodescription,Progroup,Procategory,Faparam,doctor,speciality,patient"
            query = query & " Where Billmast.Bmc_Slno = Refundbilldetl.Bmc_Slno"
            query = query & " And   Billmast.Dmc_Slno = Disbillmast.Dmc_Slno"
            query = query & " And   Refundbilldetl.Pd_Code = Prodescription.Pd_Code"
            query = query & " And   Prodescription.Pg_Code = Progroup.Pg_Code"
            query = query & " And   Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno"
            query = query & " And   Procategory.Pc_Code = Progroup.Pc_Code"
            query = query & " And   Disbillmast.Mh_Code = Faparam.Mh_Code"
            query = query & " And   patient.pt_no = Disbillmast.pt_no"
            query = query & " And   Disbillmast.do_code = doctor.do_Code"
            query = query & " And   speciality.sp_Code = doctor.sp_Code"
            query = query & " And   Refundbillmast.Rfc_Cacr In ('I')"
            query = query & " And   Disbillmast.Dmc_Cacr In ('C','R')"
            query = query & " And   Nvl(Faparam.Pac_Opipcrposting,'N') = 'N'"
            query = query & " And   Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N'"
            query = query & " And   Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'"
            query = query & " And   Disbillmast.Mh_Code In (?)"
            query = query & " And   Disbillmast.Dmd_Date >= to_date('" & dFromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/mm/yyyy hh24:mi:ss')"
            query = query & " And   Disbillmast.Dmd_Date <= to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/mm/yyyy hh24:mi:ss')"
            ' Keeps only rows whose doctor belongs to a speciality in a department that
            ' APIMASTERMAP maps to the code in the sixth parameter.
            query = query & " ) where do_code in (select do_code from doctor where sp_code in (select sp_code from department,speciality,APIMASTERMAP "
            query = query & " where department.dp_code=speciality.dp_code and APIMASTERMAP.APC_MEDIWAREMASTERCODE=department.dp_code and APC_MAPCODE=?))"

            cmdToExecute.CommandText = query
            ' OleDb matches parameters by position, not by name. The first five bind Mh_Code, one
            ' for each branch in order, and the sixth binds the map code. A null argument is
            ' passed as an empty string.
            cmdToExecute.Parameters.AddWithValue("?", If(sMhCode, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(sMhCode, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(sMhCode, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(sMhCode, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(sMhCode, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(sVendor, ""))

            ' The Using block closes the reader before Finally disposes the connection.
            Using dtReader As OleDb.OleDbDataReader = cmdToExecute.ExecuteReader
                dt.Load(dtReader)
            End Using
            Return dt
        Catch ex As Exception
            ' Logs the class, method, message and the current web request's URL, then returns
            ' whatever dt holds.
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dt
        Finally
            ' Runs on every path, including the Returns inside Try and Catch.
            cmdToExecute.Dispose()
            SQLConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the pd_code of the procedure whose description matches ProcName, ignoring case. If
    ''' there is none, it creates one under a group found from sModality and returns the new code.
    ''' On any failure it returns "".
    ''' </summary>
    Public Function GetValidProcedure(ByVal ProcName As String, ByVal sHospitalcode As String, ByVal sModality As String, ByVal sOuCode As String, ByVal sUserCode As String) As String
        Dim ObjAppset As New AppSettings
        Dim SQLConnect As New OleDb.OleDbConnection
        Dim cmdToExecute As New OleDb.OleDbCommand
        Dim sPDCODE As String = ""
        Dim Query As String = ""
        Dim ClsFun As New ClassDbFunctions
        Dim sModalityCode As String = ""
        Dim sPCCode As String = ""
        Dim dtModality As New DataTable
        Try
            SQLConnect.ConnectionString = ObjAppset.GetConnectionString
            SQLConnect.Open()
            cmdToExecute.Connection = SQLConnect

            Query = "select pd_code from prodescription where "
            Query = Query & " upper(pdc_desc)=? "

            cmdToExecute.CommandText = Query
            ' Trim and ToUpper on a null ProcName throw, which ends in the Catch and returns "".
            cmdToExecute.Parameters.AddWithValue("?", ProcName.Trim.ToUpper)
            sPDCODE = cmdToExecute.ExecuteScalar

            ' ExecuteScalar gives Nothing when no row matches. VB string equality treats Nothing
            ' as equal to "", so a missing procedure takes this creation path.
            If sPDCODE = "" Then
                Query = "select pg_code from progroup where "
                Query = Query & " upper(pgc_desc)=? "

                cmdToExecute.CommandText = Query
                cmdToExecute.Parameters.Clear()
                cmdToExecute.Parameters.AddWithValue("?", sModality.Trim.ToUpper)
                ' Finds the group whose description matches sModality, ignoring case. A miss
                ' leaves Nothing, just as for the procedure lookup.
                sModalityCode = cmdToExecute.ExecuteScalar

                If sModalityCode = "" Then
                    ' Fallback: takes the first group in category type 'R', sorted by pgc_desc,
                    ' along with its category. If no rows come back, both codes stay empty.
                    Query = "select progroup.pg_code,progroup.pc_code from progroup,procategory where progroup.pc_code=procategory.pc_code and PROCATEGORY.PCC_TYPE='R' order by  pgc_desc"
                    cmdToExecute.CommandText = Query
                    cmdToExecute.Parameters.Clear()
                    Using dtReader As OleDb.OleDbDataReader = cmdToExecute.ExecuteReader
                        dtModality.Load(dtReader)
                    End Using

                    If dtModality.Rows.Count > 0 Then
                        sModalityCode = dtModality.Rows(0).Item("PG_CODE").ToString
                        sPCCode = dtModality.Rows(0).Item("PC_CODE").ToString
                    End If
                Else
                    Query = "select pc_code from progroup where pg_code=?"
                    cmdToExecute.CommandText = Query
                    cmdToExecute.Parameters.Clear()
                    cmdToExecute.Parameters.AddWithValue("?", sModalityCode)
                    ' Appending "" turns a missing scalar into an empty string.
                    sPCCode = cmdToExecute.ExecuteScalar & ""
                End If

                ' The new code comes from ClassDbFunctions.GetMasterMaxNo. The same value is used
                ' for both PD_CODE and PDC_ALIAS.
                sPDCODE = ClsFun.GetMasterMaxNo(ProcName.Trim.ToUpper, "PRODESCRIPTION", "PD_CODE", 4, "")
                ' The new master row has rate 0 with both PDC_REQINBILLSCRN and PDC_STATUS set to
                ' 'Y'. Its seven placeholders follow the column order, with PDN_RATE and the two
                ' flags written as literals.
                Query = "Insert Into PRODESCRIPTION (PD_CODE,PDC_DESC,PDC_ALIAS,PG_CODE,PDN_RATE,PDC_REQINBILLSCRN,PDC_STATUS,PC_CODE,OU_CODE,US_CODE) values("
                Query = Query & "?,?,?,?,0,'Y','Y',?,?,?)"

                cmdToExecute.CommandText = Query
                cmdToExecute.Parameters.Clear()
                cmdToExecute.Parameters.AddWithValue("?", If(sPDCODE, ""))
                cmdToExecute.Parameters.AddWithValue("?", ProcName.Trim.ToUpper)
                cmdToExecute.Parameters.AddWithValue("?", If(sPDCODE, ""))
                cmdToExecute.Parameters.AddWithValue("?", If(sModalityCode, ""))
                cmdToExecute.Parameters.AddWithValue("?", If(sPCCode, ""))
                cmdToExecute.Parameters.AddWithValue("?", If(sOuCode, ""))
                cmdToExecute.Parameters.AddWithValue("?", If(sUserCode, ""))
                cmdToExecute.ExecuteNonQuery()

                ' Adds the per-hospital row for the new code, also at rate 0. It reuses the same
                ' command and connection after the master insert.
                Query = "Insert Into Prodescription_Multi(Mh_Code,Pd_Code,Pdn_Rate) values("
                Query = Query & "?,?,0)"

                cmdToExecute.CommandText = Query
                cmdToExecute.Parameters.Clear()
                cmdToExecute.Parameters.AddWithValue("?", If(sHospitalcode, ""))
                cmdToExecute.Parameters.AddWithValue("?", If(sPDCODE, ""))
                cmdToExecute.ExecuteNonQuery()
            End If
            SQLConnect.Close()

            ' Holds either the code that was found or the newly generated one.
            Return sPDCODE
        Catch ex As Exception
            ObjAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmdToExecute.Dispose()
            SQLConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the multihospital row for HospitalCode with its default billing doctor and user
    ''' columns. It returns Nothing, not an empty table, on failure, so callers must test for
    ''' Nothing before reading Rows.
    ''' </summary>
    Public Function GetDefaultDoctor(ByVal HospitalCode As String) As DataTable
        Dim dtTable As DataTable
        Dim sQuery As String = ""
        dtTable = New DataTable()
        Dim appset As New AppSettings()
        Dim SQLConnect As New OleDb.OleDbConnection()
        Dim cmdToExecute As New OleDb.OleDbCommand()
        Dim clsDB As New ClassDbFunctions()

        Try
            SQLConnect.ConnectionString = appset.GetConnectionString()
            SQLConnect.Open()
            cmdToExecute.Connection = SQLConnect

            sQuery = " SELECT  MHC_BILL_DEFDOCODE, MHC_LP_DEFUSCODE from multihospital where mh_code=?"
            cmdToExecute.CommandText = sQuery
            cmdToExecute.Parameters.AddWithValue("?", If(HospitalCode, ""))

            Using dtReader As OleDb.OleDbDataReader = cmdToExecute.ExecuteReader()
                dtTable.Load(dtReader)
            End Using
            Return dtTable
        Catch ex As Exception
            ' The exception object is not passed on; only its message and source go to the log
            ' text.
            appset.SaveTextToFile("BillingDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            SQLConnect.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function fn_genbilltoken for a token for the given day and hospital by
    ''' selecting it from dual. The day is embedded as an invariant dd/MM/yyyy literal, while the
    ''' hospital code is bound.
    ''' </summary>
    Public Function GetLabToken(ByVal dDate As Date, ByVal HospitalCode As String) As String
        Dim sQuery As String = ""
        Dim appset As New AppSettings()
        Dim SQLConnect As New OleDb.OleDbConnection()
        Dim cmdToExecute As New OleDb.OleDbCommand()
        Dim clsDB As New ClassDbFunctions()
        Dim labToken As String = ""
        Try
            SQLConnect.ConnectionString = appset.GetConnectionString()
            SQLConnect.Open()
            cmdToExecute.Connection = SQLConnect

            sQuery = " select fn_genbilltoken(to_date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),?) from dual"
            cmdToExecute.CommandText = sQuery
            cmdToExecute.Parameters.AddWithValue("?", If(HospitalCode, ""))
            ' A null result becomes an empty string.
            labToken = cmdToExecute.ExecuteScalar & ""

            Return labToken
        Catch ex As Exception
            appset.SaveTextToFile("BillingDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' labToken is assigned only after the scalar succeeds, so a failure returns "".
            Return labToken
        Finally
            cmdToExecute.Dispose()
            SQLConnect.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when pdcode has a prodescription_multi row for the hospital whose ou_code
    ''' equals that hospital's laboutlet. A count of 0 and any error both give False.
    ''' </summary>
    Public Function checkLabItem(ByVal pdcode As String, ByVal HospitalCode As String) As Boolean
        Dim sQuery As String = ""
        Dim appset As New AppSettings()
        Dim SQLConnect As New OleDb.OleDbConnection()
        Dim cmdToExecute As New OleDb.OleDbCommand()
        Dim clsDB As New ClassDbFunctions()
        Dim cnt As Integer = 0
        Try
            SQLConnect.ConnectionString = appset.GetConnectionString()
            SQLConnect.Open()
            cmdToExecute.Connection = SQLConnect

            sQuery = " select count(pd_code) as cnt  From prodescription_multi , multihospital Where multihospital.mh_code =prodescription_multi.mh_code "
            ' The In (?) binds a single value, so only one procedure code is tested per call.
            sQuery = sQuery & " and multihospital.laboutlet =prodescription_multi.ou_code And prodescription_multi.pd_code in (?) "
            sQuery = sQuery & " and prodescription_multi.mh_code =?"
            cmdToExecute.CommandText = sQuery
            cmdToExecute.Parameters.AddWithValue("?", If(pdcode, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(HospitalCode, ""))
            ' The count is converted implicitly to Integer before the test below.
            cnt = cmdToExecute.ExecuteScalar

            If cnt > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            appset.SaveTextToFile("BillingDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Callers cannot tell a failure from "not a lab item", because both return False.
            Return False
        Finally
            cmdToExecute.Dispose()
            SQLConnect.Dispose()
        End Try
    End Function

End Class
