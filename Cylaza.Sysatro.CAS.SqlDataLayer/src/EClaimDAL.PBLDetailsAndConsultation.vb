' Reads claim data for one bill or visit serial number from an Oracle-style database through OLE
' DB and returns each result as a DataTable. All four functions follow the same path. Each takes
' the connection string from AppSettings and opens its own connection. It binds values to
' positional ? markers in the order they appear in the SQL text, loads a reader into a new
' DataTable, and disposes the command and connection in Finally. On any exception, the message and
' the request's raw URL are written through SaveTextToFile and the function returns Nothing
' instead of a table, so callers must test for Nothing first.
Imports System.Data
Imports System.Data.SqlClient
Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail

Imports System.Data.OracleClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.DataLayer

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Returns the bill lines of bill slno, with each item netted against its returns, plus a
    ''' second set of lines grouped by scheme flag. The first part unions the bill lines with their
    ''' matching return lines. The return lines have Qty, Net and Ptpay multiplied by -1, and the
    ''' outer grouping sums them per item. An item returned in full therefore sums to 0 and is
    ''' dropped by Having Sum(Net) &lt;&gt; 0. The second part re-reads only the bill lines and
    ''' groups them together with nvl(Rpc_Scheme,'N').
    ''' </summary>
    Public Function GetPBLdetails(ByVal slno As String, ByVal splitval As String, ByVal Hosmulti As String, ByVal MHcode As String) As DataTable
        Dim m_dbConnectionObject As New OleDbConnection
        Dim m_dbCommandObject As OleDbCommand
        Dim m_dataTable As DataTable
        ' mcstr collects the SQL. wherestr and whereconn stay empty unless Hosmulti is "Y", so
        ' concatenating them otherwise adds nothing to the query.
        Dim mcstr, wherestr, whereconn As String
        Dim objAppSetting As New AppSettings

        m_dbCommandObject = New OleDbCommand()
        m_dataTable = New DataTable
        mcstr = ""
        wherestr = ""
        whereconn = ""
        Try
            m_dbConnectionObject.ConnectionString = objAppSetting.GetConnectionString
            m_dbConnectionObject.Open()
            m_dbCommandObject.Connection = m_dbConnectionObject
            ' wherestr filters the bill-side blocks on Pbillmast.MH_CODE and whereconn filters the
            ' return block on Mretmast.MH_CODE. Each adds one ? marker, which the parameter loop
            ' fills right after the matching slno.
            If Hosmulti = "Y" Then
                wherestr = " AND Pbillmast.MH_CODE=?"
                whereconn = " AND Mretmast.MH_CODE=?"
            End If

            ' With splitval "Y", Refdoctor is outer-joined through (+), so bills with no
            ' Bmc_Eclaimrefdocode still match. Doc_Moh takes Refdoctor.Doc_Regno when that code is
            ' set, otherwise Doctor.Doc_Regno. The other branch has no Refdoctor join and always
            ' uses Doctor.Doc_Regno.
            If splitval = "Y" Then
                ' Net is 0 unless Bmc_Cacr is 'R'. In that case it is the full Bdn_Amount when
                ' there is no Sc_Code, 0 when Rpc_Scheme is 'N', and otherwise the amount minus
                ' Rpn_Copayment; BDN_TOTTAXCR is then added. Ptpay takes the complementary share
                ' plus BDN_TOTTAXCH. Example: 'R', Sc_Code set, scheme 'Y', amount 100, copayment
                ' 20, taxes 5 and 1 give Net 85 and Ptpay 21.
                mcstr = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,claimformno,Ins_ApprovalCode,activityid,Remark,Modifier,'' Bmc_Cacr " & _
                  " From ( Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype, Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode,pbilldetl.bdc_activityid activityid ,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier " & _
                  " From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor" & _
                  " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code" & _
                  " And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Pbilldetl.It_Code = Meddesc.It_Code" & _
                  " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? " & wherestr & "" & _
                  "Union All" & _
                  " Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, (Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCR,0)) * -1 Net, (Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCH,0)) * -1 Ptpay, Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype, Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode ,pbilldetl.bdc_activityid activityid,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier" & _
                  " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor,Refdoctor" & _
                  " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno" & _
                  " And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And Pbillmast.Do_Code = Doctor.Do_Code And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? " & whereconn & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,claimformno,Ins_ApprovalCode,activityid,Remark,Modifier Having Sum(Net) <> 0"

                ' This block has the same 19 columns as the first, which is why the first block
                ' fills Bmc_Cacr with a literal. Here Bmc_Cacr carries the scheme flag, which is
                ' also grouped on. Returns are not read, and only 'Y' groups whose Net sum is 0 or
                ' below are kept. Example: amount 100 with copayment 100 under scheme 'Y' gives
                ' Net 0, so the line is dropped above but appears here.
                mcstr = mcstr + " Union All " & _
                  "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,claimformno,Ins_ApprovalCode,activityid,Remark,Modifier,Bmc_Cacr " & _
                    " From ( Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, Decode(Nvl(Pbillmast.Bmc_Eclaimrefdocode,'N'), 'N',Doctor.Doc_Regno,Refdoctor.Doc_Regno) Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype, Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode,pbilldetl.bdc_activityid activityid ,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier,nvl(Pbilldetl.Rpc_Scheme,'N')Bmc_Cacr " & _
                    " From Pbillmast,Pbilldetl,Meddesc,Doctor,Refdoctor" & _
                    " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code And Pbillmast.Bmc_Eclaimrefdocode = Refdoctor.Do_Code(+) And Pbilldetl.It_Code = Meddesc.It_Code" & _
                    " And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? " & wherestr & _
                    ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,claimformno,Ins_ApprovalCode,activityid,Remark,Modifier,Bmc_Cacr Having (Sum(Net) <= 0 and Bmc_Cacr='Y')"
            Else
                ' Same three blocks as the splitval branch, but without Refdoctor. The last block
                ' keeps only 'Y' groups whose Net sum is exactly 0, not 0 or below.
                mcstr = "Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,claimformno,Ins_ApprovalCode, activityid,Remark,Modifier,'' Bmc_Cacr" & _
                  " From ( Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, (Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype, Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode,pbilldetl.bdc_activityid activityid,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier" & _
                  " From Pbillmast,Pbilldetl,Meddesc,Doctor" & _
                  " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code" & _
                  " And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? " & wherestr & "" & _
                  "Union All" & _
                  " Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Mrn_Qty,0) * -1 Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, (Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)- Nvl(Mretdetl.Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0))- (Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCR,0)) * -1 Net, (Decode(Mretmast.Mrc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', (Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mretdetl.Mrn_Disamt,0)),(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0)+Nvl(Mretdetl.MRN_TOTTAXCH,0)) * -1 Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype, Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode,pbilldetl.bdc_activityid activityid,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier" & _
                  " From Pbillmast,Pbilldetl,Mretdetl,Mretmast,Meddesc,Doctor" & _
                  " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno" & _
                  " And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno And Pbillmast.Do_Code = Doctor.Do_Code And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbilldetl.Bmc_Slno = ? " & whereconn & ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,claimformno,Ins_ApprovalCode ,activityid,Remark,Modifier Having Sum(Net) <> 0"

                mcstr = mcstr + " Union All " & _
                 " Select Type,Slno,InvDate,Sum(Qty) Qty,Itemdesc,Itemcode,Sum(Net) Net,Doc_Moh,Sum(Loose) Loose,Eclaimtype,Seralias,Servdesc,Sum(Ptpay) Ptpay,claimformno,Ins_ApprovalCode, activityid,Remark,Modifier,Bmc_Cacr" & _
                 " From ( Select 'PBL' Type,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,Nvl(Bdn_Qty,0) Qty, Meddesc.Itc_Drgcode Itemdesc,Meddesc.It_Code Itemcode, (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0), Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, (Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCR,0)) Net, (Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),0)+Nvl(Pbilldetl.BDN_TOTTAXCH,0)) Ptpay, Doctor.Doc_Regno Doc_Moh,Nvl(Bdn_Loose,0) Loose,Meddesc.Itc_Eclaimtype Eclaimtype, Meddesc.Itc_Alias Seralias,Meddesc.Itc_Desc Servdesc, (pbillmast.Bmc_Insclame)claimformno,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,pbillmast.INS_PHAPPROVALCODE,pbilldetl.INS_PHDTLAPPROVALCODE)Ins_ApprovalCode,pbilldetl.bdc_activityid activityid,PBILLDETL.PBC_REMARKS  Remark,PBILLDETL.PBC_MODIFIER  Modifier,nvl(Pbilldetl.Rpc_Scheme,'N')Bmc_Cacr" & _
                 " From Pbillmast,Pbilldetl,Meddesc,Doctor" & _
                 " Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Pbillmast.Do_Code = Doctor.Do_Code" & _
                 " And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? " & wherestr & _
                 ") Group By Type,Slno,InvDate,Itemdesc,Itemcode,Doc_Moh,Eclaimtype,Seralias,Servdesc,claimformno,Ins_ApprovalCode ,activityid,Remark,Modifier,Bmc_Cacr Having (Sum(Net) = 0 and Bmc_Cacr='Y')"
            End If

            m_dbCommandObject.CommandText = mcstr
            ' OLE DB binds ? markers by position, not by name. The loop therefore adds one slno
            ' per block in SQL order, each followed by MHcode when Hosmulti is "Y": three values
            ' normally, six with the hospital filter. Any change to the block order or the filter
            ' strings needs the same change here.
            For paramIndex As Integer = 1 To 3
                ' A Nothing argument is bound as an empty string rather than left unset.
                m_dbCommandObject.Parameters.AddWithValue("?", If(slno, String.Empty))
                If Hosmulti = "Y" Then
                    m_dbCommandObject.Parameters.AddWithValue("?", If(MHcode, String.Empty))
                End If
            Next

            ' Load reads every row before the Using block closes the reader. The connection is
            ' then closed below and disposed again in Finally.
            Using ExecDbReader As OleDbDataReader = m_dbCommandObject.ExecuteReader()
                m_dataTable.Load(ExecDbReader)
            End Using
            m_dbConnectionObject.Close()
            Return m_dataTable

        Catch ObjError As Exception
            ' Logs the declaring type, the method name, the exception message and the current
            ' request's RawUrl. Building this text reads HttpContext.Current.Request, so it
            ' assumes the call runs inside a web request.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ObjError.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ObjError, "", "")
            ' Nothing, not an empty table, tells the caller that the query failed.
            Return Nothing
        Finally
            ' Finally also runs after the Return statements above, so the command and connection
            ' are released on both the success and failure paths.
            m_dbCommandObject.Dispose()
            m_dbConnectionObject.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns OPn_SBp and OPn_DBp from the nurse_assessment row with the highest na_code for visit
    ''' vscSlno, counting only rows where both values are nonzero. An empty table means no such row
    ''' exists. The hospital value bound below comes from session key HoCode.
    ''' </summary>
    Public Function getnurseassessment(ByVal vscSlno As String, Optional ByVal hosMulti As String = "", Optional ByVal MHcode As String = "") As DataTable
        Dim objAppSetting As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Dt As New DataTable
        Dim strfilename, clinicaluser As String
        strfilename = ""
        clinicaluser = ""
        Dim multiwhere As String = ""
        Try
            con.ConnectionString = objAppSetting.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' The clinical user text is concatenated into the FROM clause ahead of the table name
            ' instead of being bound, because a ? marker cannot stand for a table reference.
            clinicaluser = objAppSetting.GetClinicalUser()
            ' Two copies of vscSlno fill the subquery's ? and then the outer query's ?. The
            ' optional hospital value must be added last because multiwhere is appended at the end
            ' of the SQL.
            cmd.Parameters.AddWithValue("?", If(vscSlno, String.Empty))
            cmd.Parameters.AddWithValue("?", If(vscSlno, String.Empty))
            If hosMulti = "Y" Then
                multiwhere = " AND A.NAC_MHCODE=?"
                ' The HoCode session value is trimmed. If the key is absent, ToString on Nothing
                ' throws and the Catch block returns Nothing.
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim)
            End If
            ' Subquery B finds the largest na_code for the visit, and the outer query joins row A
            ' on it, repeating the nonzero checks. multiwhere filters only A, so when that largest
            ' row has a different NAC_MHCODE the result is empty; it does not fall back to an
            ' earlier row.
            strfilename = " select OPn_SBp,OPn_DBp " & " " & _
                         "From " & clinicaluser & " nurse_assessment A, " & _
                         "(Select max(na_code)  nacode " & _
                         " From " & clinicaluser & " nurse_assessment where  VSC_SLNO= ? " & _
                         " and OPn_DBp<>0 and OPn_SBp <>0 ) B where VSC_SLNO= ? " & _
                         " and A.NA_CODE=B.nacode and OPn_DBp<>0 and OPn_SBp <>0 " & multiwhere
            cmd.CommandText = strfilename
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(dr)
            End Using
            con.Close()
            Return Dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns opn_sbp and opn_dbp from every oppatientconsult row of visit vscSlno where both
    ''' values are nonzero, in no set order. When hosMulti is "Y", it adds an OPC_MHCODE filter
    ''' whose value comes from session key HoCode.
    ''' </summary>
    Public Function getoppatientcosult(ByVal vscSlno As String, Optional ByVal hosMulti As String = "", Optional ByVal MHcode As String = "") As DataTable
        Dim objAppSetting As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Dt As New DataTable
        Dim strfilename, clinicaluser As String
        strfilename = ""
        clinicaluser = ""
        Dim multiwhere As String = ""
        Try
            con.ConnectionString = objAppSetting.GetConnectionString
            con.Open()
            cmd.Connection = con
            clinicaluser = objAppSetting.GetClinicalUser()
            ' The query has only one slno marker, so the hospital value is the second bound value,
            ' matching the position of multiwhere at the end of the SQL.
            cmd.Parameters.AddWithValue("?", If(vscSlno, String.Empty))
            If hosMulti = "Y" Then
                multiwhere = " AND OPC_MHCODE=?"
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim)
            End If
            strfilename = "select opn_sbp, opn_dbp" & " " & _
                           "From " & clinicaluser & "oppatientconsult where  VSC_SLNO=? and OPn_DBp<>0 and OPn_SBp <>0 " & multiwhere
            cmd.CommandText = strfilename
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(dr)
            End Using
            con.Close()
            Return Dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks up the procategory pc_code reached from prodescription code itemCode through progroup,
    ''' limited to categories whose pcc_type is 'V'. An empty table means there is no such chain or
    ''' the category has another type.
    ''' </summary>
    Public Function getprocedurecode(ByVal itemCode As String) As DataTable
        Dim objAppSetting As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Dt As New DataTable
        Dim strfilename As String = ""
        Try
            con.ConnectionString = objAppSetting.GetConnectionString
            con.Open()
            cmd.Connection = con
            strfilename = " Select procategory.pc_code from  procategory,progroup,prodescription " & _
                          " where  pcc_type= 'V'  and  " & _
                          " PROCATEGORY.PC_CODE=PROGROUP.PC_CODE  " & _
                          " and  PROGROUP.PG_CODE=PRODESCRIPTION.PG_CODE " & _
                          " and  PRODESCRIPTION.PD_CODE=? "
            cmd.CommandText = strfilename
            ' The parameter is added after CommandText here, unlike in the other functions; both
            ' only need to be set before ExecuteReader runs.
            cmd.Parameters.AddWithValue("?", If(itemCode, String.Empty))
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                Dt.Load(dr)
            End Using
            con.Close()
            Return Dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
End Class
