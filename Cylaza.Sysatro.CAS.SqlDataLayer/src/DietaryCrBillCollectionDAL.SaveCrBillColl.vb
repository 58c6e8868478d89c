' Records one receipt against one or more credit diet bills as a single OleDb transaction, on a
' connection this method opens itself. The receipt number and receipt serial are drawn first, and
' then the master row is written. For each collected bill, a detail row is inserted and that
' bill's collected amount is raised. One command is reused throughout. The parameter names given
' to AddWithValue are only labels, because OleDb binds ? placeholders in the order they are added.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class DietaryCrBillCollectionDAL
    ''' <summary>
    ''' Saves a credit bill collection in one transaction: the CANRECPMAST receipt (PR_NO from
    ''' GEN_CANRECEIPTNO, as GetReceiptNo gives it, and the next PRC_SLNO), one CANRECPDETL row per
    ''' collected bill (the rows Loadbill, GetBillDetails and CancelBill work on), and each bill's
    ''' collected amount (CMN_OUTCOLL) raised by what was collected, so LoadCanbill shows what is
    ''' still due. False after rollback and logging on failure.
    ''' </summary>
    Public Function SaveCrBillColl(ByVal _Dtdata As DietaryCrBillCollectionDto, ByVal _BillDetailsList As List(Of DietaryCrBillCollectionDetlDto)) As Boolean
        Dim obj_settings As New AppSettings
        Dim obj_con As New OleDbConnection
        Dim obj_upcn As New OleDbCommand
        Dim obj_tran As OleDbTransaction = Nothing
        Dim _strSQL As String = ""
        Dim prcSlno As String = "", prNo As String = ""
        Try
            obj_con.ConnectionString = obj_settings.GetConnectionString
            obj_con.Open()
            obj_upcn.Connection = obj_con
            ' Numbering, inserts and bill updates all share this transaction, so any failure
            ' undoes all of them.
            obj_tran = obj_con.BeginTransaction()
            obj_upcn.Transaction = obj_tran

            obj_upcn.CommandText = "select GEN_CANRECEIPTNO(?) from dual"
            ' The receipt number is drawn for the DTO's outlet, or for the session's outlet when
            ' the DTO has none.
            obj_upcn.Parameters.AddWithValue("OutletCode", If(_Dtdata.OU_CODE, If(HttpContext.Current.Session("OutletCode"), "")))
            prNo = obj_upcn.ExecuteScalar() & ""
            ' A null result becomes text through & "", and in that case the sequence starts at
            ' 000001.
            If prNo = "" Then prNo = "000001"
            obj_upcn.Parameters.Clear()
            ' The serial is one above the highest numeric PRC_SLNO: if the highest is 41, the
            ' result is 42. On an empty table, NVL turns the missing maximum into 0, giving 1.
            obj_upcn.CommandText = "select NVL(MAX(TO_NUMBER(PRC_SLNO)),0)+1 from CANRECPMAST"
            prcSlno = CStr(obj_upcn.ExecuteScalar())

            _strSQL = "insert into CANRECPMAST (PRC_SLNO, PR_NO, PRD_DATE, PRC_TYPE, PT_NO, CU_CODE, PRN_AMOUNT, US_CODE, OU_CODE, PRC_FINYEAR, PRC_MHCODE) "
            _strSQL += "values (?, ?, sysdate, ?, ?, ?, ?, ?, ?, ?, ?)"
            obj_upcn.Parameters.Clear()
            obj_upcn.CommandText = _strSQL
            obj_upcn.Parameters.AddWithValue("prc_slno", prcSlno)
            obj_upcn.Parameters.AddWithValue("pr_no", prNo)
            ' A receipt with no type is stored as type R.
            obj_upcn.Parameters.AddWithValue("prc_type", If(_Dtdata.PRC_TYPE, "R"))
            obj_upcn.Parameters.AddWithValue("pt_no", If(_Dtdata.PT_NO, ""))
            obj_upcn.Parameters.AddWithValue("cu_code", If(_Dtdata.CU_CODE, ""))
            obj_upcn.Parameters.AddWithValue("prn_amount", _Dtdata.PRN_AMOUNT)
            obj_upcn.Parameters.AddWithValue("us_code", If(_Dtdata.UserCode, If(HttpContext.Current.Session("UserCode"), "")))
            obj_upcn.Parameters.AddWithValue("ou_code", If(_Dtdata.OU_CODE, ""))
            obj_upcn.Parameters.AddWithValue("finyear", If(_Dtdata.FINYEAR, ""))
            ' The hospital code is taken from the session, not from the DTO.
            obj_upcn.Parameters.AddWithValue("mhcode", If(HttpContext.Current.Session("HoCode"), ""))
            obj_upcn.ExecuteNonQuery()

            For Each _detl As DietaryCrBillCollectionDetlDto In _BillDetailsList
                obj_upcn.Parameters.Clear()
                ' RPC_SLNO holds the bill's CMC_SLNO, which links this receipt line to the bill it
                ' pays.
                obj_upcn.CommandText = "insert into CANRECPDETL (PRC_SLNO, RPC_SLNO, PRN_AMOUNT, PRD_EDDATE) values (?, ?, ?, sysdate)"
                obj_upcn.Parameters.AddWithValue("prc_slno", prcSlno)
                obj_upcn.Parameters.AddWithValue("rpc_slno", If(_detl.CMC_SLNO, ""))
                obj_upcn.Parameters.AddWithValue("prn_amount", _detl.PRN_AMOUNT)
                obj_upcn.ExecuteNonQuery()
                obj_upcn.Parameters.Clear()
                ' NVL lets a bill whose collected amount is NULL start from 0. For example, a bill
                ' with 300 collected that receives 200 ends at 500.
                obj_upcn.CommandText = "update CANBILLMAST set CMN_OUTCOLL = NVL(CMN_OUTCOLL,0) + ? where CMC_SLNO = ?"
                obj_upcn.Parameters.AddWithValue("amount", _detl.PRN_AMOUNT)
                obj_upcn.Parameters.AddWithValue("cmc_slno", If(_detl.CMC_SLNO, ""))
                obj_upcn.ExecuteNonQuery()
            Next
            obj_tran.Commit()
            obj_con.Close()
            ' True is returned only after the commit succeeds.
            Return True
        Catch ex As Exception
            If obj_tran IsNot Nothing Then
                If obj_tran IsNot Nothing Then obj_tran.Rollback()
            End If
            obj_settings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         & " , Exception: " & ex.Message & " Exception Path : " _
                                         & HttpContext.Current.Request.RawUrl _
                                         & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' A failure is reported as False rather than rethrown, so callers must check the
            ' result.
            Return False
        Finally
            obj_upcn.Dispose()
            obj_con.Dispose()
        End Try
    End Function
End Class
