' Reads and updates department stock requests and department consumption records through OLE DB,
' using Oracle-style SQL (nvl, decode, (+) joins, Sysdate). Each method opens its own connection
' from the AppSettings connection string, builds the SQL text piece by piece and adds positional ?
' parameters in the same order as their markers. Readers load the result into a DataTable; on any
' exception they log it and return Nothing, and the save method rolls back and returns False. The
' consumption flow is that GetMasterDataForConsumptionMarking lists unmarked headers, its ConsSlno
' feeds GetChildDataForConsumptionMarkingBySlNo, and those detail keys go back into
' SaveConsumptionMarkingData, which sets the marks. Several queries change shape when
' GetHospitalSettings().CentralHospital is true and then read HoCode from the web session.
Option Strict Off

Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Collections.Generic
Imports System.Data.OleDb

Partial Public Class IndentDAL

    ''' <summary>
    ''' Lists open, uncancelled requests whose src_reqto is 'P', joined to their outlet name.
    ''' sFilterConditions is raw SQL placed straight after the fixed "and", so it must hold at least
    ''' one condition. It may end in " AND", which is removed first.
    ''' </summary>
    Public Function GetPendingDepartmentRequest(sFilterConditions As String) As DataTable
        Dim objCore As New AppSettings
        Dim dtbResult As DataTable
        Dim oleCommand As New OleDbCommand
        Dim oleConnection As New OleDbConnection
        Dim ListSRMarkingDto As List(Of DeptIssueMarkingDto)
        dtbResult = New DataTable
        Dim sSqlQuery As String = ""
        Try
            ' The check ignores case and removes only one trailing " AND". For example,
            ' "STRMEDMAST.OU_CODE='A1' and" becomes "STRMEDMAST.OU_CODE='A1'". Text ending in "
            ' AND " with a trailing space is left unchanged.
            If Right(sFilterConditions.ToUpper(), 4) = " AND" Then
                sFilterConditions = sFilterConditions.Substring(0, sFilterConditions.Length - 4)
            End If
            oleConnection.ConnectionString = objCore.GetConnectionString()
            oleConnection.Open()
            oleCommand.Connection = oleConnection

            ' Columns such as ch, typ, DOC_NAME, print, sel, do_code and ptc_pttype are literals.
            ' Every row carries the same fixed values for them whatever the stored data.
            sSqlQuery = " SELECT STRMEDMAST.OU_CODE,OUTLET.OUC_DESC, SRC_PHACODE    ,   "
            ' The date is returned as 12-hour text. The ORDER BY names the table-qualified
            ' STRMEDMAST.SRD_DATE, so rows still sort by the stored date rather than by this
            ' string.
            sSqlQuery &= "         to_char(STRMEDMAST.SRD_DATE,'dd/MM/yyyy hh:mi:ss AM') SRD_DATE,    "
            sSqlQuery &= "         STRMEDMAST.SR_NO,    "
            sSqlQuery &= "         STRMEDMAST.SRC_SLNO,    "
            sSqlQuery &= "         initcap(STRMEDMAST.SRC_REQUEST) SRC_REQUEST ,''ch, 'Y' typ,''DOC_NAME,''SPC_DESC,'N' print, "
            ' Only 'H' maps to High. Every other value, including null, is shown as Low.
            sSqlQuery &= "            decode(SRD_PRIORITY,'H','High','Low') SRD_PRIORITY, "
            sSqlQuery &= "         'N' DRC_DISCHARGEADVICE,'N' sel,SRC_SLNO DR_SLNO,'' do_code,'NO' ptc_pttype "
            sSqlQuery &= "  FROM STRMEDMAST,outlet  "
            ' A null SRC_CANCEL counts as not cancelled, and a null SRC_CLOSE counts as open.
            sSqlQuery &= "  where   nvl( STRMEDMAST.SRC_CANCEL, 'N')='N' and   (STRMEDMAST.OU_CODE =OUTLET.OU_CODE )  and    nvl(STRMEDMAST.SRC_CLOSE,'N')<>'Y' "
            sSqlQuery &= "  and STRMEDMAST.src_reqto='P' and  " & sFilterConditions & "  order by SRD_PRIORITY,STRMEDMAST.SRD_DATE Desc "
            oleCommand.CommandText = sSqlQuery
            Using oleReader = oleCommand.ExecuteReader
                dtbResult.Load(oleReader)
            End Using
            oleConnection.Close()
            Return dtbResult
        Catch ex As Exception
            ' The log line combines the class name, the method name, the exception message and the
            ' current request's RawUrl. It therefore needs HttpContext.Current. Callers get
            ' Nothing rather than an empty table on failure and must test for it.
            objCore.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the item lines of one request, identified by SRC_SLNO, with stock figures added for
    ''' each item. OLE DB binds ? by position, not by name. For that reason each AddWithValue call
    ''' sits right next to the text holding its marker. The command has four parameters when the
    ''' hospital is central and two otherwise.
    ''' </summary>
    Public Function GetDepartmentRequestedItemList(SrcSlno As String) As DataTable
        Dim objCore As New AppSettings
        Dim dtbResult As DataTable
        Dim oleCommand As New OleDbCommand
        Dim oleConnection As New OleDbConnection
        Dim sSqlQuery As String = ""
        Dim bIsCentral As Boolean
        dtbResult = New DataTable
        Try
            oleConnection.ConnectionString = objCore.GetConnectionString()
            oleConnection.Open()
            oleCommand.Connection = oleConnection
            bIsCentral = GetHospitalSettings().CentralHospital
            sSqlQuery = "SELECT  "
            ' slno and ItemSlno are the same row number, following SRN_ORDER.
            sSqlQuery &= " ROW_NUMBER() OVER(ORDER BY  STRMEDDETL.SRN_ORDER) as slno,"
            sSqlQuery &= " ROW_NUMBER() OVER(ORDER BY  STRMEDDETL.SRN_ORDER) as ItemSlno,"
            ' A null or zero strip count becomes 1. itnpack multiplies pack by strip under the
            ' same rule. For example, pack 10 with strip 0 gives 10 × 1 = 10, and a null pack with
            ' strip 5 gives 1 × 5 = 5.
            sSqlQuery &= " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) itnstrip,"
            sSqlQuery &= " (DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)))*"
            sSqlQuery &= " (DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1))) itnpack,"
            sSqlQuery &= " STRMEDDETL.IT_CODE MedCode, "
            sSqlQuery &= " MEDDESC.ITC_DESC item,"
            sSqlQuery &= " MEDDESC.ITC_ALIAS itemcode,"
            sSqlQuery &= " STRMEDDETL.SRN_QTY ItemQty,"
            sSqlQuery &= "  Null Issitcode,"
            sSqlQuery &= " Null Issitem,"
            sSqlQuery &= " STRMEDDETL.SRN_SUPQTY SupQty,"
            sSqlQuery &= " STRMEDDETL.SRC_SLNO DbSerialNo,"
            sSqlQuery &= " STRMEDDETL.SR_NO SrNo,"
            sSqlQuery &= " STRMEDDETL.SRD_DATE ReqDate,"
            sSqlQuery &= " nvl(STRMEDDETL.SRC_CANCEL,'N') SrcCancel,"
            sSqlQuery &= " STRMEDDETL.SRN_ORDER OrderNo,"
            sSqlQuery &= " 0 ReorderLevel,"
            sSqlQuery &= " 0 ReorderQty,SRN_SALEQTY,'' batch,0 qohloose,0 rate,'' issueqty,'' looseqty,NVL(MEDDESC.ITC_BREAKABLE,'N') breakable, "
            sSqlQuery &= " nvl(MEDDESC.ITN_BREAKQTY,0) breakqty,'' doctype,'' docno,'' itcslno,'' mrptype,0 itnmrp,0 itnOrgMrp,'' txcode,'N' cssd,0 ItAmount,MEDCATEGORY.MCC_BATCHRQD, "
            ' pqoh is the on-hand quantity of this item in the pharmacy named by the request's
            ' SRC_PHACODE. It falls back to 0 when no stock row exists.
            sSqlQuery &= " nvl((SELECT NVL(PHAMEDDETL.ITN_QOH,0) FROM PHAMEDDETL,PHARMACY WHERE PHARMACY.PH_CODE =STRMEDMAST.SRC_PHACODE  "
            If bIsCentral = True Then
                sSqlQuery &= " AND PHC_MHCODE=? "
                ' ToString on a missing session value throws, and the Catch then returns Nothing.
                ' GetMasterDataForConsumptionMarking uses Convert.ToString instead, which yields
                ' an empty string.
                oleCommand.Parameters.AddWithValue("HoCode", System.Web.HttpContext.Current.Session("HoCode").ToString())
            End If
            sSqlQuery &= " and PHAMEDDETL.OU_CODE =PHARMACY.OU_CODE "
            sSqlQuery &= " and PHAMEDDETL.IT_CODE =MEDDESC.IT_CODE),0) pqoh,'N' APPROVE, "
            sSqlQuery &= " 0 QOH,STRMEDMAST.OU_CODE, "
            ' AQTY is the item's ITN_MAXQTY in the requesting outlet, or 0 when it has none.
            sSqlQuery &= " nvl((SELECT NVL(PHAMEDDETL.ITN_MAXQTY,0) FROM PHAMEDDETL WHERE PHAMEDDETL.OU_CODE =STRMEDMAST.OU_CODE  "
            If bIsCentral = True Then
                sSqlQuery &= " AND PHC_MHCODE=? "
                oleCommand.Parameters.AddWithValue("HoCode2", System.Web.HttpContext.Current.Session("HoCode").ToString())
            End If
            sSqlQuery &= " and phameddetl.it_code =MEDDESC.IT_CODE),0) AQTY, "
            ' PQTY adds up requested minus supplied quantity for the same item, outlet and
            ' SDC_MHCODE over every open, uncancelled request. For example, another open request
            ' for 10 with 4 supplied contributes 6.
            sSqlQuery &= "(SELECT ROUND(NVL(SUM(NVL(STRD.SRN_QTY,0) - NVL(STRD.SRN_SUPQTY,0) ),'0'),2) PEND_QTY" &
                " FROM STRMEDDETL STRD,STRMEDMAST STRM" &
                " WHERE STRM.SRC_SLNO = STRD.SRC_SLNO" &
                " AND   STRD.IT_CODE = STRMEDDETL.IT_CODE" &
                " AND   STRM.OU_CODE = STRMEDMAST.OU_CODE" &
                " AND   STRD.SDC_MHCODE = STRMEDDETL.SDC_MHCODE" &
                " AND   NVL(STRM.SRC_CLOSE,'N') = 'N'" &
                " AND   NVL(STRM.SRC_CANCEL,'N') = 'N'"
            ' The NOT IN list holds one bound value, so only the request being shown is left out
            ' of its own pending total.
            sSqlQuery &= " and STRM.SRC_SLNO not in (?)) PQTY,"
            ' A Nothing serial number is bound as an empty string. The same value is bound again
            ' below for the main WHERE clause, because each ? needs its own parameter.
            oleCommand.Parameters.AddWithValue("SrcSlno", If(SrcSlno, ""))
            sSqlQuery &= " UOM.UNC_ALIAS,SRN_REMARK,MEDCATEGORY.MC_CODE mccode,MCC_DESC MedCatName,ITC_ALIAS MedAlias,NVL(MEDDESC.ITC_ASSESTITEM,'N') ITC_ASSESTITEM, "
            sSqlQuery &= " NVL(STRMEDDETL.SRD_DEPAUTH,'N') SRD_DEPAUTH,NVL(STRMEDDETL.SRD_GENAUTH,'N') SRD_GENAUTH, "
            sSqlQuery &= " NVL(STRMEDDETL.SRC_UOMTYPE,'N') SRC_UOMTYPE,NVL(STRMEDDETL.SRN_UOMQTY,STRMEDDETL.SRN_QTY)SRN_UOMQTY  "
            sSqlQuery &= " FROM STRMEDDETL,MEDDESC,UOM,MEDCATEGORY,STRMEDMAST "
            sSqlQuery &= " WHERE "
            sSqlQuery &= " STRMEDDETL.SRC_SLNO=?"
            oleCommand.Parameters.AddWithValue("SrcSlno2", If(SrcSlno, ""))
            sSqlQuery &= " AND STRMEDDETL.SRC_SLNO=STRMEDMAST.SRC_SLNO "
            ' The (+) makes UOM optional, so an item without a unit still appears with a null
            ' UNC_ALIAS.
            sSqlQuery &= " AND MEDDESC.UN_CODE=UOM.UN_CODE(+) "
            sSqlQuery &= " AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE "
            sSqlQuery &= " AND MEDDESC.IT_CODE=STRMEDDETL.IT_CODE(+)"
            sSqlQuery &= " ORDER BY STRMEDDETL.SRN_ORDER "
            oleCommand.CommandText = sSqlQuery
            Using oleReader = oleCommand.ExecuteReader
                dtbResult.Load(oleReader)
            End Using
            ' The connection is not closed here; the Finally block's Dispose releases it.
            Return dtbResult
        Catch ex As Exception
            objCore.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists consumption headers of one outlet that are neither cancelled nor marked. Because
    ''' Dec_Mark defaults to 'Y' in the nvl, a header with a null mark is excluded too. _filter is
    ''' raw SQL appended after the outlet join and must begin with its own "And". Slno numbers the
    ''' rows by consumption date, newest first.
    ''' </summary>
    Public Function GetMasterDataForConsumptionMarking(ByVal oucode As String, Optional ByVal _filter As String = "") As DataTable
        Dim objCore As New AppSettings
        Dim dtbResult As DataTable
        Dim oleCommand As New OleDbCommand
        Dim oleConnection As New OleDbConnection
        Dim ListSRMarkingDto As List(Of DeptIssueMarkingDto)
        dtbResult = New DataTable
        Dim sSqlQuery As String = ""
        Dim sWhereCond As String = ""
        Try
            oleConnection.ConnectionString = objCore.GetConnectionString()
            oleConnection.Open()
            ' Sets the class-level sClinicalUser field from AppSettings. This query does not read
            ' it.
            sClinicalUser = objCore.GetClinicalUser()
            oleCommand.Connection = oleConnection
            sSqlQuery = "Select Row_Number () Over (Order By Deptconsumptionmast.Ded_Date Desc) Slno, "
            sSqlQuery &= "Deptconsumptionmast.Dec_No ConsNo, "
            sSqlQuery &= "Deptconsumptionmast.Dec_Slno ConsSlno, "
            sSqlQuery &= "To_Char(Deptconsumptionmast.Ded_Date, 'dd/MM/yyyy') ConsDate, "
            ' A null Pt_No gives 'Stock Consumption'. Any other value gives 'Patient Wise
            ' Consumption', except the literal 'N', which also counts as stock.
            sSqlQuery &= "Decode(Nvl(Deptconsumptionmast.Pt_No,'N'),'N','Stock Consumption','Patient Wise Consumption') Consummode,"
            ' In central mode the clinic name comes from the header's own Dec_Mhcode. Otherwise it
            ' is the single name in the Hospital table.
            If GetHospitalSettings().CentralHospital Then
                sSqlQuery &= "(Select Initcap(Multihospital.Mhc_Desc) From Multihospital Where Multihospital.Mh_Code = Deptconsumptionmast.Dec_Mhcode ) Clinic, "
            Else
                sSqlQuery &= "(Select Initcap(Hoc_Name) From Hospital) Clinic, "
            End If
            sSqlQuery &= "Initcap(Outlet.Ouc_Desc) Outlet "
            sSqlQuery &= "From Deptconsumptionmast,Outlet "
            sSqlQuery &= "Where Nvl(Deptconsumptionmast.Dec_Cancel,'N') = 'N' "
            sSqlQuery &= "And Nvl(Deptconsumptionmast.Dec_Mark,'Y') = 'N' "
            sSqlQuery &= "And Deptconsumptionmast.Ou_Code = ? "
            ' OuCode is added before the optional HoCode, matching the order of their ? markers in
            ' the text.
            oleCommand.Parameters.AddWithValue("OuCode", If(oucode, ""))
            If GetHospitalSettings().CentralHospital Then
                sSqlQuery &= "And Deptconsumptionmast.Dec_Mhcode = ? "
                oleCommand.Parameters.AddWithValue("HoCode", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            End If
            sSqlQuery &= "And Deptconsumptionmast.Ou_Code = Outlet.Ou_Code  "
            If _filter <> "" Then
                sSqlQuery &= _filter
            End If

            oleCommand.CommandText = sSqlQuery
            Using oleReader = oleCommand.ExecuteReader
                dtbResult.Load(oleReader)
            End Using
            oleConnection.Close()
            Return dtbResult
        Catch ex As Exception
            objCore.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the still-unmarked detail lines (Dcc_Mark null or 'N') of one consumption serial,
    ''' with item and category names. Rownum is assigned without an ORDER BY, so Slno follows
    ''' retrieval order.
    ''' </summary>
    Public Function GetChildDataForConsumptionMarkingBySlNo(Dec_Slno As String) As DataTable
        Dim objCore As New AppSettings
        Dim dtbResult As DataTable
        Dim oleCommand As New OleDbCommand
        Dim oleConnection As New OleDbConnection
        Dim ListSRMarkingDto As List(Of DeptIssueMarkingDto)
        dtbResult = New DataTable
        Dim sSqlQuery As String = ""
        Dim sWhereCond As String = ""
        Try
            oleConnection.ConnectionString = objCore.GetConnectionString()
            oleConnection.Open()
            sClinicalUser = objCore.GetClinicalUser()
            oleCommand.Connection = oleConnection

            sSqlQuery = "Select Deptconsumptionmast.Dec_No, "
            sSqlQuery &= "Rownum Slno, "
            sSqlQuery &= "Deptconsumptiondetl.Dec_Slno, "
            sSqlQuery &= "Deptconsumptiondetl.It_Code, "
            sSqlQuery &= "Meddesc.Itc_Alias, "
            ' The batch number is shown only when the item's category requires batches. Otherwise
            ' it is a single space.
            sSqlQuery &= "Decode(Medcategory.Mcc_Batchrqd,'Y',Deptconsumptiondetl.Itc_Batchno,' ') Itc_Batchno, "
            sSqlQuery &= "Round(Deptconsumptiondetl.Itn_Mrp,2) Itn_Mrp, "
            sSqlQuery &= "Initcap(Meddesc.Itc_Desc) Itc_Desc, "
            sSqlQuery &= "To_Char(Deptconsumptiondetl.Itd_Expdate, 'dd/MM/yyyy') Itd_Expdate, "
            sSqlQuery &= "Round(Dcn_Qty,2) Sin_Qty, "
            sSqlQuery &= "Round(Dcn_Loose,2) Loose_Qty, "
            sSqlQuery &= "Medcategory.Mcc_Alias,Initcap(Medcategory.Mcc_Desc) Mcc_Desc, "
            ' Dec_Slno, It_Code, Itc_Doctype, Itc_Docno and Itc_Slno together form the match key
            ' that SaveConsumptionMarkingData uses to mark a line.
            sSqlQuery &= "Deptconsumptiondetl.Itc_Docno,Deptconsumptiondetl.Itc_Doctype,Deptconsumptiondetl.Itc_Slno "
            sSqlQuery &= "From Deptconsumptiondetl, "
            sSqlQuery &= "Meddesc, "
            sSqlQuery &= "Deptconsumptionmast, "
            sSqlQuery &= "Medcategory "
            sSqlQuery &= "Where Deptconsumptiondetl.Dec_Slno = ? "
            oleCommand.Parameters.AddWithValue("DecSlno", If(Dec_Slno, ""))
            sSqlQuery &= "And Meddesc.It_Code = Deptconsumptiondetl.It_Code "
            sSqlQuery &= "And Deptconsumptiondetl.Dec_Slno = Deptconsumptionmast.Dec_Slno "
            sSqlQuery &= "And Meddesc.Mc_Code = Medcategory.Mc_Code And Nvl(Deptconsumptiondetl.Dcc_Mark,'N') = 'N'"
            oleCommand.CommandText = sSqlQuery
            Using oleReader = oleCommand.ExecuteReader
                dtbResult.Load(oleReader)
            End Using
            oleConnection.Close()
            Return dtbResult
        Catch ex As Exception
            objCore.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Marks the listed consumption detail lines inside one transaction, recording the session
    ''' UserCode and Sysdate. If CountOfItems is exactly "Y", it also marks each item's header,
    ''' which removes the header from GetMasterDataForConsumptionMarking. Any failure rolls back
    ''' every update and returns False. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveConsumptionMarkingData(ByVal ListSRMarkingDto As List(Of DeptIssueMarkingDto), Optional ByVal CountOfItems As String = "") As Boolean
        Dim objCore As New AppSettings
        Dim oleConnection As New OleDbConnection
        Dim oleCommand As New OleDbCommand
        Dim oleTrans As OleDbTransaction = Nothing
        Dim sSqlQuery As String = ""
        Try
            oleConnection.ConnectionString = objCore.GetConnectionString()
            oleConnection.Open()
            oleCommand.Connection = oleConnection
            oleTrans = oleConnection.BeginTransaction
            oleCommand.Transaction = oleTrans
            For Each SingleItem In ListSRMarkingDto
                Dim objItem As DeptIssueMarkingDto = SingleItem

                ' The command is reused for each statement, so old parameters must be cleared.
                ' Otherwise stale values would shift every positional ? onto the wrong value.
                oleCommand.Parameters.Clear()
                sSqlQuery = "Update Deptconsumptiondetl  "
                sSqlQuery &= "Set Dcc_Mark = 'Y',Dcc_Markuscode = ?, "
                ' UserCode is added first because its marker is the first ? in the SET clause.
                oleCommand.Parameters.AddWithValue("UserCode", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                sSqlQuery &= "Ddd_Markdate = Sysdate "
                ' An item whose five keys match no row updates nothing, and this raises no error.
                sSqlQuery &= "Where Dec_Slno = ? And It_Code = ? And "
                oleCommand.Parameters.AddWithValue("DecSlno", If(objItem.IMC_Slno, ""))
                oleCommand.Parameters.AddWithValue("ItCode", If(objItem.IT_Code, ""))
                sSqlQuery &= "Itc_Doctype=? And Itc_Docno = ? And "
                oleCommand.Parameters.AddWithValue("DocType", If(objItem.ITC_Doc_Type, ""))
                oleCommand.Parameters.AddWithValue("DocNo", If(objItem.ITC_Doc_No, ""))
                sSqlQuery &= "Itc_Slno = ?"
                oleCommand.Parameters.AddWithValue("ItcSlno", If(objItem.ITC_SlNo, ""))
                oleCommand.CommandText = sSqlQuery
                oleCommand.ExecuteNonQuery()

                ' The comparison is case-sensitive, and the default "" skips it. The header update
                ' runs once per item, so a list of three lines from one header sets the same
                ' Dec_Mark three times.
                If CountOfItems = "Y" Then
                    oleCommand.Parameters.Clear()
                    sSqlQuery = "Update Deptconsumptionmast  "
                    sSqlQuery &= "Set Dec_Mark = 'Y' "
                    sSqlQuery &= "Where Dec_Slno = ?"
                    oleCommand.Parameters.AddWithValue("DecSlno", If(objItem.IMC_Slno, ""))
                    oleCommand.CommandText = sSqlQuery
                    oleCommand.ExecuteNonQuery()
                End If
                objItem = Nothing
            Next
            oleTrans.Commit()
            oleConnection.Close()
            Return True
        Catch ex As Exception
            ' oleTrans is still Nothing when the failure happens before BeginTransaction, for
            ' example when Open fails, so a rollback is attempted only when a transaction exists.
            If oleTrans IsNot Nothing Then oleTrans.Rollback()
            objCore.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oleCommand.Dispose()
            oleConnection.Dispose()
        End Try
    End Function
End Class
