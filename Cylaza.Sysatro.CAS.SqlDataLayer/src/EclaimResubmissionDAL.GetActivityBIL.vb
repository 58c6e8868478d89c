' Fetches the billed ('BIL') lines of one bill through OleDb and returns them as a DataTable, with
' refunds netted against the original charges. It uses Oracle SQL functions such as Nvl and
' Decode. When an activity id is given, it first matches lines by bill serial number and activity
' id. If that finds nothing, or no activity id is given, it matches by bill serial number and CPT
' code instead. Both searches share one connection, one command and one result table, so the
' parameters are rebound between them. Any error is logged and returns Nothing instead of a table.
Imports Cylaza.Sysatro.CAS.Core.EclaimResubmissionDto
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class EclaimResubmissionDAL
    ''' <summary>
    ''' The result has one row per grouped bill line, with Qty, Net and Ptpay summed across charge
    ''' and refund rows. Callers must handle a Nothing return, which comes from the exception path,
    ''' as well as an empty table.
    ''' </summary>
    Public Function GetActivityBIL(ByVal _dto As Core.EclaimResubmissionDto) As DataTable
        Dim obj As New AppSettings
        Dim _oconn As New OleDb.OleDbConnection
        Dim _ocmd As New OleDbCommand
        ' The same table receives the rows of whichever query runs last. The CPT-code fallback
        ' only runs after the first load added no rows, so rows from the two searches never mix.
        Dim dtBILGrig As New DataTable
        Dim sSQLString As String = ""
        Dim _sCriteria As String = ""
        Dim SqlQuery As String = ""
        Dim dr As DataRow
        Try

            ' This sets the class-level sClinicalUser value; this method itself does not read it
            ' afterwards.
            sClinicalUser = obj.GetClinicalUser()
            _oconn.ConnectionString = obj.GetConnectionString()
            ' One open connection serves both queries. It is closed before each normal return and
            ' disposed in Finally.
            _oconn.Open()

            ' VB string comparison treats Nothing as equal to "", so a null ActivityId also takes
            ' the CPT-code path in the Else branch.
            If _dto.ActivityId <> "" Then
                ' The inner query unions charge rows from Billmast/Billdetl with refund rows from
                ' Refundbillmast/Refundbilldetl for the same bill line. Refund rows have Net and
                ' Ptpay multiplied by -1 and Qty forced to 0, so refunds reduce amounts but not
                ' quantity. Cancelled masters or details ('N' is the default for nulls) are
                ' excluded. Only the charge branch uses DISTINCT, so identical charge rows count
                ' once while repeated refund rows each count. The outer query sums per line key
                ' and drops groups whose Net sums to zero unless Allowzero is not 'N'.
                SqlQuery = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net," _
                & "Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,Allowzero From " _
                & "( " _
                & "Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty, " _
                & "Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " _
                & "Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0, " _
                & "(Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Net, " _
                & "Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', " _
                & "(Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))))) Ptpay, " _
                & "Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " _
                & "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " _
                & "From Billmast,Billdetl,Prodescription,Doctor " _
                & "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code And " _
                & "Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And " _
                & "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And " _
                & "Billmast.Bmc_Slno = ? And " _
                & "Billdetl.bdc_activityid = ? " _
                & "Union All " _
                & "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, " _
                & "Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " _
                & "Decode(Refundbillmast.Rfc_Cacr,'R', (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " _
                & "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " _
                & "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0, " _
                & "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " _
                & "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " _
                & "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " _
                & "From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And " _
                & "Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno And " _
                & "Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt And Billdetl.Pd_Code = Refundbilldetl.Pd_Code And Refundbilldetl.Pd_Code = Prodescription.Pd_Code And " _
                & "Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And " _
                & "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And " _
                & "Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' And Billdetl.Bmc_Slno = ? And " _
                & "Billdetl.bdc_activityid = ? " _
                & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode," _
                & "Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "
                sSQLString = SqlQuery
                _ocmd.Connection = _oconn
                _ocmd.CommandText = sSQLString
                ' OleDb binds ? markers by position, not by name, so these four values must follow
                ' the query's order: bill serial, activity id, bill serial, activity id. Null DTO
                ' values are sent as empty strings.
                _ocmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                _ocmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
                _ocmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
                _ocmd.Parameters.AddWithValue("?", If(_dto.ActivityId, ""))
                ' The reader is disposed before any further command runs on the same connection.
                Using reader = _ocmd.ExecuteReader
                    dtBILGrig.Load(reader)
                End Using

                ' Only an empty result falls back to the CPT-code search. A non-empty result
                ' returns at once, and Finally still disposes the command and connection.
                If dtBILGrig.Rows.Count > 0 Then
                    _oconn.Close()
                    Return dtBILGrig
                Else
                    ' This query is the same as the activity query except that charge rows match
                    ' on Billdetl.Bdc_cptcode and refund rows on Refundbilldetl.rfc_cptcode. In
                    ' both queries the doctor join uses BDC_REQDOCODE when present. Otherwise it
                    ' uses Billmast.Do_Code when Pk_Code is null, and Billdetl.Bmc_Do_Code when
                    ' Pk_Code is set.
                    SqlQuery = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net," _
                    & "Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,Allowzero From " _
                    & "( " _
                    & "Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty, " _
                    & "Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " _
                    & "Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0, " _
                    & "(Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Net, " _
                    & "Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', " _
                    & "(Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))))) Ptpay, " _
                    & "Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " _
                    & "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " _
                    & "From Billmast,Billdetl,Prodescription,Doctor " _
                    & "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code And " _
                    & "Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And " _
                    & "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And " _
                    & "Billmast.Bmc_Slno = ? And " _
                    & "Billdetl.Bdc_cptcode= ? " _
                    & "Union All " _
                    & "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, " _
                    & "Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " _
                    & "Decode(Refundbillmast.Rfc_Cacr,'R', (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " _
                    & "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " _
                    & "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0, " _
                    & "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " _
                    & "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " _
                    & "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " _
                    & "From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And " _
                    & "Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno And " _
                    & "Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt And Billdetl.Pd_Code = Refundbilldetl.Pd_Code And Refundbilldetl.Pd_Code = Prodescription.Pd_Code And " _
                    & "Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And " _
                    & "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And " _
                    & "Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' And Billdetl.Bmc_Slno = ? And " _
                    & "Refundbilldetl.rfc_cptcode = ? " _
                    & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode," _
                    & "Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "
                    sSQLString = SqlQuery
                End If
            Else
                ' Worked example of the Net/Ptpay rules: Bmc_Cacr 'R', Sc_Code set, Rpc_Scheme
                ' 'Y', Bmn_Netamt 100, Bmn_Deduct 10, Rpn_Copayment 5 gives Net 85 and Ptpay 15.
                ' With no Sc_Code, Net is 100 and Ptpay 0. With scheme 'N', Net is 0 and Ptpay
                ' 100. A full refund of the first case adds Net -85, so the group sums to 0 and is
                ' dropped when Allowzero is 'N'. When Cacr is not 'R', Net is 0 and Ptpay is null,
                ' because that Decode has no default.
                SqlQuery = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net," _
                & "Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,initcap(Servdesc)Servdesc,Doc_Name,Sum(Ptpay) Ptpay,Allowzero From " _
                & "( " _
                & "Select distinct 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Nvl(Pdn_Qty,0) Qty, " _
                & "Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " _
                & "Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0, " _
                & "(Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Net, " _
                & "Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N', " _
                & "(Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))))) Ptpay, " _
                & "Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " _
                & "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " _
                & "From Billmast,Billdetl,Prodescription,Doctor " _
                & "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Pd_Code = Prodescription.Pd_Code And " _
                & "Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And " _
                & "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And " _
                & "Billmast.Bmc_Slno = ? And " _
                & "Billdetl.Bdc_cptcode= ? " _
                & "Union All " _
                & "Select 'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 Qty, " _
                & "Prodescription.Cpt_Code Itemdesc,Prodescription.Pd_Code Itemcode, " _
                & "Decode(Refundbillmast.Rfc_Cacr,'R', (Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0), " _
                & "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))- " _
                & "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net, Decode(Refundbillmast.Rfc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0, " _
                & "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+ " _
                & "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))))) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Billdetl.Bmc_Cnt,Billdetl.Ins_Approvalcode, " _
                & "Nvl(Pdc_Eclaimtype,3) Eclaimtype,Prodescription.Pdc_Alias Seralias,Prodescription.Pdc_Desc Servdesc,Doctor.Doc_Name,Nvl(BILLDETL.BDC_ZERORATE,'N') Allowzero " _
                & "From Billmast,Billdetl,Refundbillmast,Refundbilldetl,Prodescription,Doctor Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And " _
                & "Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno And " _
                & "Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt And Billdetl.Pd_Code = Refundbilldetl.Pd_Code And Refundbilldetl.Pd_Code = Prodescription.Pd_Code And " _
                & "Decode(Nvl(Billmast.Pk_Code,'N'),'N',nvl(billdetl.BDC_REQDOCODE,Billmast.Do_Code),nvl(billdetl.BDC_REQDOCODE,Billdetl.Bmc_Do_Code))  = Doctor.Do_Code And " _
                & "Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Billdetl.Bmc_Cancel,'N') = 'N' And " _
                & "Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Nvl(Refundbilldetl.Rfc_Cancel,'N') = 'N' And Billdetl.Bmc_Slno = ? And " _
                & "Refundbilldetl.rfc_cptcode = ? " _
                & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode," _
                & "Doc_Moh,Bmc_Cnt,Ins_Approvalcode,Eclaimtype,Seralias,Servdesc,Doc_Name,Allowzero having not  (SUM (Net) = 0 and allowzero='N') "
                sSQLString = SqlQuery
            End If

            ' This point is reached both from the empty activity-search fallback and from the
            ' no-activity-id path, so the command is set up again here for either case.
            _ocmd.Connection = _oconn
            _ocmd.CommandText = sSQLString
            ' Clearing is required because the activity path already bound four parameters.
            ' Without it, eight values would be bound against four markers and the positions would
            ' no longer line up.
            _ocmd.Parameters.Clear()
            ' The positional order here is bill serial, CPT code, bill serial, CPT code, matching
            ' the two halves of the union.
            _ocmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
            _ocmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
            _ocmd.Parameters.AddWithValue("?", If(_dto.BillSlno, ""))
            _ocmd.Parameters.AddWithValue("?", If(_dto.CptCode, ""))
            Using reader = _ocmd.ExecuteReader
                ' If this follows an empty first load, the table already has columns from that
                ' load, and only the fallback's rows are added.
                dtBILGrig.Load(reader)
            End Using

            _oconn.Close()
            ' The table may be empty if neither search matched. An empty table is returned rather
            ' than Nothing.
            Return dtBILGrig


        Catch ex As Exception
            ' The log entry records the declaring type, the method name, the exception message and
            ' the raw URL of the current HTTP request, and the exception object is passed along
            ' too.
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is returned on any failure, including connection and query errors, so
            ' failures differ from a search that found no rows.
            Return Nothing
        Finally
            ' Finally runs on every path, including the early return inside the activity branch
            ' and the exception path, so the command and connection are always released.
            _ocmd.Dispose()
            _oconn.Dispose()
        End Try
    End Function
End Class
