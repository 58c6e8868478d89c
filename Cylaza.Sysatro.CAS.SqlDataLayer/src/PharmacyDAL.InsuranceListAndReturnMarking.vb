' Data-access methods for insurance lookup, barcode saving and medicine-return marking, each
' opening its own OleDb connection from AppSettings and closing it in a Finally block.
' GetInsuranceList assembles one SQL string and binds positional "?" parameters in the same order
' as their placeholders. The reads return a DataTable, or Nothing after logging a failure.
' SaveBarCodeDetails writes all of its items in one transaction. GetMedicineMarkList lists return
' rows whose mark is still 'N', and SaveMedicineReturnMArking sets that mark to 'Y' for one row's
' date, serial, item and batch, which removes the row from later lists.
#Region "Namespace"
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlTypes 'added on 26092013
#End Region

Partial Public Class PharmacyDAL
#Region "GetInsuranceList"
    ''' <summary>
    ''' Returns the insurance rows for a patient or insurance record, with the policy, scheme,
    ''' customer and TPA names, an Active/Expired status and a copay percentage chosen by ipOp. The
    ''' filter depends on which of ptno, inNo, insslno and erx are non-empty. In VB a Nothing string
    ''' equals "", so a missing argument takes the same branch as an empty one and is bound as "".
    ''' Returns Nothing when an error is logged, so callers must tell that apart from an empty
    ''' table.
    ''' </summary>
    Public Function GetInsuranceList(ByVal ptno As String, ByVal mhcode As String, Optional ByVal inNo As String = "", Optional ByVal insslno As String = "", Optional ByVal erx As String = "", Optional ByVal ipOp As String = "") As DataTable
        Dim appSet As New AppSettings
        Dim myda As OleDbDataAdapter
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstr As String = ""
        Try
            conn.ConnectionString = appSet.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            Dim OuCode As Object
            ' A missing "Multi" key means "N". Any other value, not only "Y", takes the UNION ALL
            ' query in the Else branch.
            Dim TPACodeMultiOU As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(TPACodeMultiOU) Then
                TPACodeMultiOU = "N"
            End If

            ' The central-hospital flag is read as a string. In the "N" query it decides whether
            ' results are limited to mhcode. The Else branch always applies that limit.
            sqlstr = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = sqlstr
            OuCode = Convert.ToString(cmd.ExecuteScalar)

            '******************************************************************************
            '** Revision History 
            '** Build No.		:	Catalog: 13 : FE: INSURANCE ID LOOKUP - CO-PAY Display
            '** Revised Date	:	09022012
            '** 	Desciption	:	Added DISTINCT Code and changes "WHERE " clause to improve performance
            '******************************************************************************
            If TPACodeMultiOU = "N" Then
                ' Single-query form: each patient policy is joined to its insurer, its policy
                ' (matched on insurer and policy code), its scheme and a customer.
                sqlstr = " select distinct PATINSURANCE.INS_SLNO ,PATINSURANCE.TP_CODE ,PATINSURANCE.IN_CODE ,PATINSURANCE.PO_CODE ,PATINSURANCE.INS_POLICYNO , "
                sqlstr = sqlstr & "nvl(PATINSURANCE.IP_COPERBASEDON,'N')IP_COPERBASEDON ,NVL(PATINSURANCE.PHIP_COPAYMENTPER,'0')PHIP_COPAYMENTPER,  "
                sqlstr = sqlstr & "nvl(PATINSURANCE.OP_COPERBASEDON,'N')OP_COPERBASEDON ,NVL(PATINSURANCE.PH_COPAYMENTPER,'0')PH_COPAYMENTPER,  "
                sqlstr = sqlstr & "PATINSURANCE.POC_TYPE ,PATINSURANCE.IND_PFDATE ,to_char(PATINSURANCE.IND_PTO,'dd/MM/yyyy')IND_PTO ,INSURANCEMASTER.INC_DESC , NVL(TPAMASTER.cu_code,INSURANCEMASTER.cu_code)cu_code, "
                sqlstr = sqlstr & "  schememast.scc_desc,CUSTOMER.cuc_name, "
                sqlstr = sqlstr & "TPAMASTER.TPA_NAME,POLICYMASTER.POC_NAME, POLICYMASTER.SC_CODE, "
                ' Compares dates only, so a policy whose IND_PTO is today is still 'Active' and
                ' one that ended yesterday is 'Expired'.
                sqlstr = sqlstr & " CASE  "
                sqlstr = sqlstr & "  WHEN TRUNC(PATINSURANCE.IND_PTO) < TRUNC(sysdate) "
                sqlstr = sqlstr & "            THEN  "
                sqlstr = sqlstr & "              'Expired' "
                sqlstr = sqlstr & "              else "
                sqlstr = sqlstr & "               'Active'  "
                sqlstr = sqlstr & "         END  stat, "
                ' Decode picks the copay by visit type: 'OP' returns PH_COPAYMENTPER, 'IP' returns
                ' PHIP_COPAYMENTPER, and anything else, including "", returns 0. OleDb binds "?"
                ' by position, so this parameter is added here because its placeholder comes
                ' before every WHERE placeholder.
                sqlstr = sqlstr & "Decode(?,'OP',NVL(PATINSURANCE.PH_COPAYMENTPER,'0'),'IP',NVL(PATINSURANCE.PHIP_COPAYMENTPER,'0'),0) Copay, "
                cmd.Parameters.AddWithValue("?", If(ipOp, ""))
                sqlstr = sqlstr & "Nvl(Ptc_Copayded_Insslno,'') Ptc_Copayded_Insslno "
                sqlstr = sqlstr & "from patinsurance,insurancemaster,TPAMASTER ,POLICYMASTER,schememast,CUSTOMER "
                sqlstr = sqlstr & "where INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE  and "
                sqlstr = sqlstr & "(POLICYMASTER.IN_CODE =PATINSURANCE.IN_CODE and POLICYMASTER.PO_CODE =PATINSURANCE.PO_CODE ) and "
                ' The (+) makes TPAMASTER an outer join, so policies with no TPA still appear. The
                ' customer then comes from the TPA if there is one, otherwise from the insurer.
                sqlstr = sqlstr & "TPAMASTER.TP_CODE (+)=PATINSURANCE.TP_CODE  and "
                sqlstr = sqlstr & " POLICYMASTER.SC_CODE   = schememast.SC_CODE and  NVL(TPAMASTER.cu_code,INSURANCEMASTER.cu_code)=CUSTOMER.cu_code  "

                ' When erx is set and there is no patient number, exactly one key is used:
                ' INS_SLNO first, then INC_INSUNIQUE, otherwise PT_NO. Because ptno is empty on
                ' this path, that last fallback binds "".
                If ((erx <> "") And (ptno = "")) Then

                    If (insslno <> "") Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INS_SLNO =? "
                        cmd.Parameters.AddWithValue("?", insslno)
                    ElseIf ((inNo <> "") And (ptno = "")) Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INC_INSUNIQUE =? "
                        cmd.Parameters.AddWithValue("?", inNo)

                    Else
                        sqlstr = sqlstr + "AND PATINSURANCE.PT_NO =? "
                        cmd.Parameters.AddWithValue("?", If(ptno, ""))

                    End If

                Else
                    ' Otherwise INC_INSUNIQUE is used only without a patient number, and PT_NO is
                    ' used in every other case. For example, ptno "P1", inNo "" and insslno "3"
                    ' gives PT_NO = P1 AND INS_SLNO = 3.
                    If ((inNo <> "") And (ptno = "")) Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INC_INSUNIQUE =? "
                        cmd.Parameters.AddWithValue("?", inNo)
                    Else
                        sqlstr = sqlstr + "AND PATINSURANCE.PT_NO =? "
                        cmd.Parameters.AddWithValue("?", If(ptno, ""))
                    End If
                    ' INS_SLNO narrows the result only when inNo is empty. An insurance unique
                    ' number already identifies the record, so insslno is ignored alongside it.
                    If inNo = "" And insslno <> "" Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INS_SLNO =? "
                        cmd.Parameters.AddWithValue("?", insslno)
                    End If
                End If

                ' mhcode is bound twice, once for the patient insurance row and once for the
                ' policy, so both must belong to the same hospital code.
                If OuCode = "Y" Then
                    sqlstr = sqlstr + " AND PATINSURANCE.PTC_MHCODE =? "
                    cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                    sqlstr = sqlstr + " AND policymaster.mh_code = ?"
                    cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                End If
            Else
                ' Multi form, first half: policies with no TPA (tp_code IS NULL), matched to the
                ' policy by insurer and policy code, with the customer outer-joined from the
                ' insurer.
                sqlstr = "SELECT DISTINCT PATINSURANCE.INS_SLNO , "
                ' Empty TP_CODE and TPA_NAME stand in for the TPA columns so both halves of the
                ' UNION ALL have the same column count and order. Any column added to one half
                ' must be added to the other at the same position.
                sqlstr = sqlstr & "  '' TP_CODE , "
                sqlstr = sqlstr & "  PATINSURANCE.IN_CODE , "
                sqlstr = sqlstr & "  PATINSURANCE.PO_CODE , "
                sqlstr = sqlstr & "  PATINSURANCE.INS_POLICYNO , "
                sqlstr = sqlstr & "  PATINSURANCE.POC_TYPE , "
                sqlstr = sqlstr & "  PATINSURANCE.IND_PFDATE , "
                sqlstr = sqlstr & "  TO_CHAR(PATINSURANCE.IND_PTO,'dd/MM/yyyy')IND_PTO , "
                sqlstr = sqlstr & "  INSURANCEMASTER.INC_DESC , "
                sqlstr = sqlstr & "  INSURANCEMASTER.cu_code, "
                sqlstr = sqlstr & "  NVL(PATINSURANCE.IP_COPERBASEDON,'N')IP_COPERBASEDON , "
                sqlstr = sqlstr & "  NVL(PATINSURANCE.PHIP_COPAYMENTPER,'0')PHIP_COPAYMENTPER, "
                sqlstr = sqlstr & "  NVL(PATINSURANCE.OP_COPERBASEDON,'N')OP_COPERBASEDON , "
                sqlstr = sqlstr & "  NVL(PATINSURANCE.PH_COPAYMENTPER,'0')PH_COPAYMENTPER, "
                sqlstr = sqlstr & "  schememast.scc_desc, "
                sqlstr = sqlstr & "  CUSTOMER.cuc_name, "
                sqlstr = sqlstr & "  '' TPA_NAME, "
                sqlstr = sqlstr & "  POLICYMASTER.POC_NAME, "
                sqlstr = sqlstr & "  POLICYMASTER.SC_CODE, "
                sqlstr = sqlstr & "  CASE "
                sqlstr = sqlstr & "  WHEN TRUNC(PATINSURANCE.IND_PTO) < TRUNC(sysdate) "
                sqlstr = sqlstr & "    THEN 'Expired' "
                sqlstr = sqlstr & "    ELSE 'Active' "
                sqlstr = sqlstr & "  END STAT, "
                sqlstr = sqlstr & "Decode(?,'OP',NVL(PATINSURANCE.PH_COPAYMENTPER,'0'),'IP',NVL(PATINSURANCE.PHIP_COPAYMENTPER,'0'),0) Copay, "
                cmd.Parameters.AddWithValue("?", If(ipOp, ""))
                sqlstr = sqlstr & "Nvl(Ptc_Copayded_Insslno,'') Ptc_Copayded_Insslno "
                sqlstr = sqlstr & "FROM patinsurance, "
                sqlstr = sqlstr & "  insurancemaster, "
                sqlstr = sqlstr & "  POLICYMASTER, "
                sqlstr = sqlstr & "  CUSTOMER, "
                sqlstr = sqlstr & "  SCHEMEMAST "
                sqlstr = sqlstr & "WHERE INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE "
                sqlstr = sqlstr & "AND POLICYMASTER.IN_CODE      =PATINSURANCE.IN_CODE "
                sqlstr = sqlstr & "AND POLICYMASTER.PO_CODE      =PATINSURANCE.PO_CODE "
                sqlstr = sqlstr & "AND INSURANCEMASTER.cu_code   =CUSTOMER.cu_code(+) "
                sqlstr = sqlstr & "AND POLICYMASTER.SC_CODE      = schememast.SC_CODE "
                sqlstr = sqlstr & "AND patinsurance.tp_code     IS NULL "

                ' Same key selection as the single-query form, repeated for this half because each
                ' half carries its own placeholders.
                If ((erx <> "") And (ptno = "")) Then

                    If (insslno <> "") Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INS_SLNO =? "
                        cmd.Parameters.AddWithValue("?", insslno)
                    ElseIf ((inNo <> "") And (ptno = "")) Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INC_INSUNIQUE =? "
                        cmd.Parameters.AddWithValue("?", inNo)
                    Else
                        sqlstr = sqlstr + "AND PATINSURANCE.PT_NO =? "
                        cmd.Parameters.AddWithValue("?", If(ptno, ""))
                    End If
                Else
                    If ((inNo <> "") And (ptno = "")) Then
                        sqlstr = sqlstr + " AND PATINSURANCE.INC_INSUNIQUE =? "
                        cmd.Parameters.AddWithValue("?", inNo)
                    Else
                        sqlstr = sqlstr + "AND PATINSURANCE.PT_NO  = ? "
                        cmd.Parameters.AddWithValue("?", If(ptno, ""))
                    End If
                    If inNo = "" And insslno <> "" Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INS_SLNO =? "
                        cmd.Parameters.AddWithValue("?", insslno)
                    End If
                End If
                ' Each half binds its own copy of the Decode, key and mhcode parameters. The full
                ' order is therefore ipOp, keys, mhcode, mhcode, then ipOp, keys, mhcode, mhcode.
                sqlstr = sqlstr + "AND PATINSURANCE.PTC_MHCODE  =? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                sqlstr = sqlstr + "AND policymaster.mh_code     =? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))

                ' Second half: policies with a TPA. The policy is matched through tp_code and
                ' po_code instead of insurer code, and TPAMASTER is an inner join here. UNION ALL
                ' keeps duplicate rows across the halves, while DISTINCT removes them only within
                ' each half.
                sqlstr = sqlstr & "UNION ALL "
                sqlstr = sqlstr & "SELECT DISTINCT PATINSURANCE.INS_SLNO , "
                sqlstr = sqlstr & "  PATINSURANCE.TP_CODE , "
                sqlstr = sqlstr & "  PATINSURANCE.IN_CODE , "
                sqlstr = sqlstr & "  PATINSURANCE.PO_CODE , "
                sqlstr = sqlstr & "  PATINSURANCE.INS_POLICYNO , "
                sqlstr = sqlstr & "  PATINSURANCE.POC_TYPE , "
                sqlstr = sqlstr & "  PATINSURANCE.IND_PFDATE , "
                sqlstr = sqlstr & "  TO_CHAR(PATINSURANCE.IND_PTO,'dd/MM/yyyy')IND_PTO , "
                sqlstr = sqlstr & "  INSURANCEMASTER.INC_DESC , "
                sqlstr = sqlstr & "  NVL(TPAMASTER.cu_code,INSURANCEMASTER.cu_code)cu_code, "
                sqlstr = sqlstr & "  NVL(PATINSURANCE.IP_COPERBASEDON,'N')IP_COPERBASEDON , "
                sqlstr = sqlstr & "  NVL(PATINSURANCE.PHIP_COPAYMENTPER,'0')PHIP_COPAYMENTPER, "
                sqlstr = sqlstr & "  NVL(PATINSURANCE.OP_COPERBASEDON,'N')OP_COPERBASEDON , "
                sqlstr = sqlstr & "  NVL(PATINSURANCE.PH_COPAYMENTPER,'0')PH_COPAYMENTPER, "
                sqlstr = sqlstr & "  schememast.scc_desc, "
                sqlstr = sqlstr & "  CUSTOMER.cuc_name, "
                sqlstr = sqlstr & "  TPAMASTER.TPA_NAME, "
                sqlstr = sqlstr & "  POLICYMASTER.POC_NAME, "
                sqlstr = sqlstr & "  POLICYMASTER.SC_CODE, "
                sqlstr = sqlstr & "  CASE "
                sqlstr = sqlstr & "  WHEN TRUNC(PATINSURANCE.IND_PTO) < TRUNC(sysdate) "
                sqlstr = sqlstr & "    THEN 'Expired' "
                sqlstr = sqlstr & "    ELSE 'Active' "
                sqlstr = sqlstr & "  END stat, "
                sqlstr = sqlstr & "Decode(?,'OP',NVL(PATINSURANCE.PH_COPAYMENTPER,'0'),'IP',NVL(PATINSURANCE.PHIP_COPAYMENTPER,'0'),0) Copay, "
                cmd.Parameters.AddWithValue("?", If(ipOp, ""))
                sqlstr = sqlstr & "Nvl(Ptc_Copayded_Insslno,'') Ptc_Copayded_Insslno "
                sqlstr = sqlstr & "FROM patinsurance, "
                sqlstr = sqlstr & "  insurancemaster, "
                sqlstr = sqlstr & "  TPAMASTER , "
                sqlstr = sqlstr & "  POLICYMASTER, "
                sqlstr = sqlstr & "  schememast, "
                sqlstr = sqlstr & "  CUSTOMER "
                sqlstr = sqlstr & "WHERE INSURANCEMASTER.IN_CODE =PATINSURANCE.IN_CODE "
                sqlstr = sqlstr & "AND (POLICYMASTER.tp_CODE     =PATINSURANCE.tp_CODE "
                sqlstr = sqlstr & "AND POLICYMASTER.PO_CODE      =PATINSURANCE.PO_CODE ) "
                sqlstr = sqlstr & "AND TPAMASTER.TP_CODE         =PATINSURANCE.TP_CODE "
                sqlstr = sqlstr & "AND POLICYMASTER.SC_CODE      = schememast.SC_CODE "
                sqlstr = sqlstr & "AND  NVL(TPAMASTER.cu_code,INSURANCEMASTER.cu_code) = CUSTOMER.cu_code "

                If ((erx <> "") And (ptno = "")) Then

                    If (insslno <> "") Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INS_SLNO =? "
                        cmd.Parameters.AddWithValue("?", insslno)
                    ElseIf ((inNo <> "") And (ptno = "")) Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INC_INSUNIQUE =? "
                        cmd.Parameters.AddWithValue("?", inNo)
                    Else
                        sqlstr = sqlstr + "AND PATINSURANCE.PT_NO =? "
                        cmd.Parameters.AddWithValue("?", If(ptno, ""))
                    End If
                Else
                    If ((inNo <> "") And (ptno = "")) Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INC_INSUNIQUE =? "
                        cmd.Parameters.AddWithValue("?", inNo)
                    Else
                        sqlstr = sqlstr + "AND PATINSURANCE.PT_NO        = ? "
                        cmd.Parameters.AddWithValue("?", If(ptno, ""))
                    End If
                    If inNo = "" And insslno <> "" Then
                        sqlstr = sqlstr + "AND PATINSURANCE.INS_SLNO =? "
                        cmd.Parameters.AddWithValue("?", insslno)
                    End If
                End If
                sqlstr = sqlstr + "AND PATINSURANCE.PTC_MHCODE   =? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                sqlstr = sqlstr + "AND policymaster.mh_code      =? "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            End If
            ' Appended after the last WHERE clause, so it sorts the whole result (the full union
            ' in the Multi case) by the first column, INS_SLNO, highest first.
            sqlstr = sqlstr & "ORDER BY 1 DESC"
            cmd.CommandText = sqlstr
            ' The reader is closed by Using before the connection closes. Load takes its column
            ' names from the aliases in the SELECT.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            conn.Close()


            Return dt
        Catch ex As Exception
            ' The log entry includes the raw URL of the current HTTP request, so this relies on
            ' running inside a web request.
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

#End Region

#Region "Bar Code Details By 20131028"
    ''' <summary>
    ''' For each DTO, inserts a PSTBARCODE row typed 'S' and copies the same barcode onto the
    ''' PHAMEDSTOCK rows matching its item, document number, document type, serial and OU. An empty
    ''' list commits nothing and returns True. Any failure is logged and rethrown as "Failed to Save
    ''' billing".
    ''' </summary>
    Public Function SaveBarCodeDetails(ByVal _ListBilling As List(Of PharmacyDTO)) As Boolean
        Dim appSet As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim commdb As New ClassDbFunctions
        Dim tran As OleDbTransaction
        Dim billSlno As String = ""
        Dim ListSql As List(Of String) = New List(Of String)()
        Try
            conn.ConnectionString = appSet.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' Both statements for every item run in this one transaction. Commit is reached only
            ' after all items succeed, so an exception skips it.
            tran = conn.BeginTransaction()
            cmd.Transaction = tran

            Dim pharBillDTL As New DataTable

            Dim oPharmacyDAL As New PharmacyDAL
            Dim oDBFunction As New ClassDbFunctions
            Dim PType As String = ""
            Dim ItPref As String = ""
            Dim ITNo As String = ""
            Dim potItcc As String = ""
            Dim pitItcc As String = ""
            Dim ItNrPref As String = ""

            For Each it As PharmacyDTO In _ListBilling
                Dim qt As PharmacyDTO = it
                ' Clearing is required because the command is reused and OleDb binds "?" by
                ' position. Leftover values would shift every placeholder.
                cmd.Parameters.Clear()
                billSlno = "INSERT INTO PSTBARCODE( "
                billSlno = billSlno & " PDN_BARCODE, IT_CODE, ITC_DOCNO	, ITC_DOCTYPE, ITC_SLNO, it_type, OU_CODE, USCODE) "
                ' The seven "?" map in order to barcode, item code, document number, document
                ' type, serial, OU and user code. it_type is fixed in the text, so it takes no
                ' parameter.
                billSlno = billSlno & " VALUES (?,?, ?,?,?,'S', ?,? ) "
                cmd.Parameters.AddWithValue("?", If(qt.barcode, ""))
                cmd.Parameters.AddWithValue("?", Trim(qt.medicineCode))
                cmd.Parameters.AddWithValue("?", If(qt.docno, ""))
                cmd.Parameters.AddWithValue("?", If(qt.docType, ""))
                cmd.Parameters.AddWithValue("?", If(qt.itcslno, ""))
                cmd.Parameters.AddWithValue("?", Trim(qt.OuCode))
                cmd.Parameters.AddWithValue("?", Trim(qt.UserCode))

                cmd.CommandText = billSlno
                cmd.ExecuteNonQuery()

                cmd.Parameters.Clear()
                ' The parameters are added in the same order as the placeholders: the barcode for
                ' SET, then item, document number, document type, serial and OU for WHERE. No user
                ' code is bound, because this statement has no user placeholder.
                billSlno = "UPDATE  PHAMEDSTOCK SET "
                billSlno = billSlno & " PDN_BARCODE=? "
                cmd.Parameters.AddWithValue("?", If(qt.barcode, ""))
                billSlno = billSlno & " WHERE IT_CODE=? AND ITC_DOCNO=? AND ITC_DOCTYPE=? "
                cmd.Parameters.AddWithValue("?", Trim(qt.medicineCode))
                cmd.Parameters.AddWithValue("?", If(qt.docno, ""))
                cmd.Parameters.AddWithValue("?", If(qt.docType, ""))
                billSlno = billSlno & " AND ITC_SLNO=? AND OU_CODE=? "
                cmd.Parameters.AddWithValue("?", If(qt.itcslno, ""))
                cmd.Parameters.AddWithValue("?", Trim(qt.OuCode))

                cmd.CommandText = billSlno
                cmd.ExecuteNonQuery()

            Next
            ' Commit follows the loop, so a failure on any item stops the commit for every item.
            tran.Commit()
            conn.Close()

            Return True
        Catch ex As Exception

            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If ex.Message.Contains("PR_PBILLMAST") Or ex.Message.Contains("BMCSLNO") Then
            End If
            ' The original exception is kept as InnerException. Unlike the read methods, this one
            ' throws instead of returning a failure value.
            Throw New Exception("Failed to Save billing", ex)

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "View Medicine Marking Summary"
    ''' <summary>
    ''' Lists medicine returns for one OU that are not cancelled and not yet marked, with quantity
    ''' totalled per return day, category, item, batch and serial. The columns supplied are the ones
    ''' SaveMedicineReturnMArking needs. Returns Nothing after logging a failure.
    ''' </summary>
    Public Function GetMedicineMarkList(ByVal oucode As String) As DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim appSet As New AppSettings
        Dim dt As New DataTable
        Dim sql As String = ""
        Try
            conn.ConnectionString = appSet.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sql = " SELECT to_char(trunc(MRETDETL.MRD_DATE),'dd/mm/yyyy') MRD_DATE, "
            sql = sql + "         MEDCATEGORY.MC_CODE, "
            sql = sql + "         MEDCATEGORY.MCC_DESC, "
            sql = sql + "         MRETDETL.IT_CODE, "
            sql = sql + "         MEDDESC.ITC_DESC, "
            sql = sql + "         MRETDETL.ITC_BATCHNO, "
            ' Quantities are summed over all rows sharing a day, category, item, batch, mark and
            ' serial, because the GROUP BY uses TRUNC on the date. Two returns of the same batch
            ' under one serial on one day therefore show as a single line.
            sql = sql + "         SUM(MRN_QTY) qty, "
            sql = sql + "         MRETDETL.MRET_MARK, MRETDETL.MRC_SLNO "
            sql = sql + "  FROM MRETDETL, MEDCATEGORY, MEDDESC "
            sql = sql + " WHERE MRETDETL.IT_CODE=MEDDESC.IT_CODE "
            sql = sql + "AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE  "
            ' Only rows still marked 'N' are listed, so once SaveMedicineReturnMArking sets 'Y'
            ' the row no longer appears.
            sql = sql + "AND MRETDETL.MRET_MARK='N'  "
            sql = sql + "AND MRETDETL.OU_CODE =  ? "
            cmd.Parameters.AddWithValue("?", If(oucode, ""))
            sql = sql + "AND MRETDETL.MRC_CANCEL = 'N' "
            sql = sql + "GROUP BY trunc(MRETDETL.MRD_DATE),  "
            sql = sql + "         MEDCATEGORY.MC_CODE, "
            sql = sql + "         MRETDETL.IT_CODE, "
            sql = sql + "         MRETDETL.ITC_BATCHNO, "
            sql = sql + "         MRETDETL.MRET_MARK,MRETDETL.MRC_SLNO, MEDDESC.ITC_DESC,MEDCATEGORY.MCC_DESC "
            ' Newest return day first. Within a day, rows are ordered by category, item and batch.
            sql = sql + "ORDER BY trunc(MRETDETL.MRD_DATE) DESC, MC_CODE, IT_CODE, ITC_BATCHNO  "

            cmd.CommandText = sql
            dt.Clear()
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            conn.Close()
            Return dt

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#Region "Save Medicine Return Marking "
    ''' <summary>
    ''' Marks matching return rows as 'Y' for one day, serial and item, and for one batch when a
    ''' batch is given. Returns True once the update runs, even if it changed no rows, because the
    ''' affected count is not checked.
    ''' </summary>
    Public Function SaveMedicineReturnMArking(ByVal retDate As Date, ByVal mrc_slno As String, ByVal it_code As String, ByVal itc_batchno As String) As Boolean
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim appSet As New AppSettings
        Dim sql As String = ""
        Try
            conn.ConnectionString = appSet.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' retDate is written as dd/MM/yyyy with the invariant culture and read back by to_date
            ' in the same format. Both BETWEEN bounds are that same day, so this matches any
            ' MRD_DATE time on that date; for example, retDate 05/03 marks rows stamped 05/03 at
            ' 00:00 and at 23:59.
            sql = "update MRETDETL SET MRET_MARK ='Y' WHERE  trunc (MRD_DATE) between to_date('" + retDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') and to_date('" + retDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy') AND mrc_slno =? and IT_CODE =?"
            cmd.Parameters.AddWithValue("?", If(mrc_slno, ""))
            cmd.Parameters.AddWithValue("?", If(it_code, ""))
            ' An empty batch number adds no batch filter, so every batch of the item under that
            ' serial and day is marked.
            If itc_batchno <> "" Then
                sql = sql + " AND ITC_BATCHNO =?"
                cmd.Parameters.AddWithValue("?", itc_batchno)
            End If

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            Return True
        Catch ex As Exception
            ' After logging, execution leaves the Try without a Return, so the function yields
            ' False, the default Boolean.
            appSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region


End Class
