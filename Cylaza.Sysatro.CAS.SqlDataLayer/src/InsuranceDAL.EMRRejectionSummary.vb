' Builds a summary of insurance claim results over a date range by running one Oracle query
' through OLE DB and returning its rows as a DataTable. The single method first reads a
' hospital-level flag. It then assembles ten UNION ALL branches that pair each of five bill or
' receipt master tables with denial rows and with fully paid rows, and gives each branch the same
' optional MH_CODE, DO_CODE and date filters. A rank over claim bill number and activity keeps
' every zero-rejection row and, among denial rows, only the lowest rejected amount per activity.
' Any failure is logged and the method returns Nothing.
Imports FentaVo.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.web
Imports System.web.UI
Imports System.web.UI.Page
Imports System.text
Imports System.Data.OleDb
Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Returns the rows invoiceno, Billno, NetAmount, Copay and Rej, ordered by Billno. NetAmount
    ''' holds the claimed total and Copay the paid amount, because the inner query renames those
    ''' columns. fdte and tdte count as whole days. When Docode is empty, DO_CODE is not filtered.
    ''' SelCriter "REM" tests the remittance submission date, and any other value tests the master
    ''' table's own bill date. The method reads HttpContext.Current when the MH_CODE filter is on
    ''' and when it logs an error.
    ''' </summary>
    Public Function GetEMRRejctionSummary(ByVal fdte As Date, ByVal tdte As Date, Optional ByVal Docode As String = "", Optional ByVal SelCriter As String = "") As DataTable
        ' AppSettings supplies the connection string here and the error logging used in the Catch
        ' block.
        Dim objDBCon As New AppSettings
        Dim dtInsv As New DataTable
        Dim dbc As New OleDbConnection
        Dim Sqlstring As String = ""
        Dim afilt As String = ""

        ' The same command runs both the flag lookup and the main query. Every parameter is added
        ' after the lookup has run, so the lookup takes none and all of them belong to the main
        ' query.
        Dim objcmd As New OleDbCommand
        Try
            dbc.ConnectionString = objDBCon.GetConnectionString
            dbc.Open()
            objcmd.Connection = dbc
            Dim sqlstr As String
            ''Output Result
            Dim cgHo As Object
            ' NVL turns a null flag into 'N', so only a stored 'Y' switches on the MH_CODE
            ' filters. ExecuteScalar reads the first column of the first row only, so if HOSPITAL
            ' holds several rows, the first one returned decides.
            sqlstr = "SELECT NVL(HOC_CENTRALHOSPITAL,'N') FROM HOSPITAL"
            objcmd.CommandText = sqlstr
            ' cgHo stays an Object and is compared with "Y" by late binding. It is read once and
            ' reused for all ten branches.
            cgHo = objcmd.ExecuteScalar
            ' The first branch joins each DisBILLMAST bill to its denial rows on a key made of the
            ' first four characters of DMC_SLNO followed by DM_NO: DMC_SLNO "S001X" with DM_NO
            ' "123" gives "S001123". In a denial row COPAY is the paid part and NETAMOUNT the
            ' rejected part, so COPAY 30 with NETAMOUNT 70 gives Claimed 100, PaidAmount 30 and
            ' RejectedAmt 70, and a null counts as 0. The IPADMISS join only requires a matching
            ' admission row; none of its columns are selected.
            Sqlstring = "WITH rnkdata AS " & _
                    " ( " & _
                    "SELECT  " & _
            "         invoiceno, " & _
            "         Slno Billno, " & _
            "         claimed NetAmount, " & _
            "         paidamount Copay, " & _
            "         rejectedamt Rej " & _
            "    , eBILLNO " & _
            ",inssubno, " & _
            " rank() over (partition BY eBILLNO,ACTIVITYID order by RejectedAmt,ACTIVITYID,inssubno desc ) rnk " & _
            "FROM " & _
            "  (SELECT  " & _
            "    DisBILLMAST.DM_NO InvoiceNo, " & _
            "    DisBILLMAST.DMC_SLNO Slno, " & _
            "    (NVL (ECLAIMDENIAL.COPAY, 0) + NVL (ECLAIMDENIAL.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (ECLAIMDENIAL.COPAY, 0) PaidAmount, " & _
            "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt " & _
            "    ,ECLAIMDENIAL.BILLNO eBILLNO " & _
            ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID " & _
            "  FROM  " & _
            "    DisBILLMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimdenial, " & _
            "    IPADMISS " & _
            "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO" & _
            "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
            "  AND DisBILLMAST.DMC_SLNO                   = IPADMISS.DMC_SLNO " & _
            "  AND ECLAIMDENIAL.MODULE                    = 'IPC' "
                     
            ' Each of the ten branches carries its own copy of this check, so with the flag on the
            ' same session value is bound ten times.
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND DisBILLMAST.MH_CODE  = ?"
                ' OLE DB binds '?' placeholders by position, not by name. Each AddWithValue must
                ' therefore follow its placeholder in text order. Moving a filter line without its
                ' AddWithValue shifts every later value onto the wrong column. If the session
                ' holds no "HoCode", ToString on Nothing throws, and the Catch returns Nothing.
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            ' VB string comparison treats Nothing as equal to "", so both a missing and an empty
            ' Docode skip this filter and add no parameter.
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND DisBILLMAST.DO_CODE                    = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            ' Dates go into the SQL as literals, not parameters, so they add no placeholders and
            ' leave the positional order intact. Only a SelCriter equal to "REM" selects the
            ' remittance submission date.
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Both bounds use only the date part, from 00:00:00 on the first day to 23:59:59
                ' on the last. Passing the same day twice returns that whole day, and a tdte
                ' earlier than fdte matches nothing.
                Sqlstring = Sqlstring + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' In the fully paid branches RejectedAmt is fixed at 0 and Claimed equals PaidAmount,
            ' both taken from NETAMOUNT. These rows therefore always pass the final Rej=0 test,
            ' whatever their rank. The MODULE test keeps each branch to the claim rows of its own
            ' master table.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT  " & _
            "    DisBILLMAST.DM_NO InvoiceNo, " & _
            "    DisBILLMAST.DMC_SLNO Slno, " & _
            "    (NVL (eclaimfullypaid.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (eclaimfullypaid.NETAMOUNT, 0) PaidAmount, " & _
            "    0 RejectedAmt " & _
            "    ,eclaimfullypaid.BILLNO eBILLNO " & _
            ",eclaimfullypaid.inssubno,eclaimfullypaid.ACTIVITYID " & _
            "  FROM  " & _
            "    DisBILLMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimfullypaid, " & _
            "    IPADMISS " & _
            "  WHERE eclaimfullypaid.BILLNO = SUBSTR (DisBILLMAST.DMC_SLNO, 1, 4) || DisBILLMAST.DM_NO " & _
            "  AND eclaimfullypaid.rem_no                    = eclaimremitance.rem_no " & _
            "  AND DisBILLMAST.DMC_SLNO                      = IPADMISS.DMC_SLNO " & _
            "  AND eclaimfullypaid.MODULE                    = 'IPC' "

            ' The fully paid branch repeats the three filters. Its placeholders come after the
            ' first branch's in the text, so its parameters must be added after those.
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND DisBILLMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND DisBILLMAST.DO_CODE                       = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND DisBILLMAST.DMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND DisBILLMAST.DMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The OPBILLMAST branches build the key from OPC_SLNO and OP_NO, use OPD_DATE as the
            ' bill date, match module 'OPC' and have no IPADMISS join.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT  " & _
            "    OPBILLMAST.OP_NO InvoiceNo, " & _
            "    OPBILLMAST.OPC_SLNO Slno, " & _
            "    (NVL (ECLAIMDENIAL.COPAY, 0) + NVL (ECLAIMDENIAL.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (ECLAIMDENIAL.COPAY, 0) PaidAmount, " & _
            "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt " & _
            "    ,ECLAIMDENIAL.BILLNO eBILLNO " & _
            ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID " & _
            "  FROM  " & _
            "    OPBILLMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimdenial " & _
            "  WHERE ECLAIMDENIAL.BILLNO = SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO " & _
            "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
            "  AND ECLAIMDENIAL.MODULE                    = 'OPC' "
            ' This filter is on OPBILLMAST's own MH_CODE, since each branch filters the master
            ' table it reads.
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND OPBILLMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND OPBILLMAST.DO_CODE                    = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' This is the fully paid counterpart for OPBILLMAST, with the same key, module and
            ' date column as the denial branch above.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT  " & _
            "    OPBILLMAST.OP_NO InvoiceNo, " & _
            "    OPBILLMAST.OPC_SLNO Slno, " & _
            "    ( NVL (eclaimfullypaid.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (eclaimfullypaid.Netamount, 0) PaidAmount, " & _
            "    0 RejectedAmt " & _
            "    ,eclaimfullypaid.BILLNO eBILLNO " & _
            ",eclaimfullypaid.inssubno,eclaimfullypaid.ACTIVITYID " & _
            "  FROM  " & _
            "    OPBILLMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimfullypaid " & _
            "  WHERE eclaimfullypaid.BILLNO= SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4) || OPBILLMAST.OP_NO " & _
            "  AND eclaimfullypaid.rem_no                    = eclaimremitance.rem_no " & _
            "  AND eclaimfullypaid.MODULE                    = 'OPC' "
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND OPBILLMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND OPBILLMAST.DO_CODE                        = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND OPBILLMAST.OPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND OPBILLMAST.OPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The PBILLMAST branches build the key from BMC_SLNO and BM_NO, use BMD_DATE as the
            ' bill date and match module 'PBL'.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT  " & _
            "    PBILLMAST.BM_NO InvoiceNo, " & _
            "    PBILLMAST.BMC_SLNO Slno, " & _
            "    (NVL (ECLAIMDENIAL.COPAY, 0) + NVL (ECLAIMDENIAL.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (ECLAIMDENIAL.COPAY, 0) PaidAmount, " & _
            "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt " & _
            "    ,ECLAIMDENIAL.BILLNO eBILLNO " & _
            ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID " & _
            "  FROM  " & _
            "    PBILLMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimdenial " & _
            "  WHERE ECLAIMDENIAL.BILLNO=SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO " & _
            "  AND eclaimdenial.rem_no                    = eclaimremitance.rem_no " & _
            "  AND ECLAIMDENIAL.MODULE                    = 'PBL' "
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND PBILLMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND PBILLMAST.DO_CODE                      = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' This is the fully paid counterpart for PBILLMAST, under the same module 'PBL'.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT  " & _
            "    PBILLMAST.BM_NO InvoiceNo, " & _
            "    PBILLMAST.BMC_SLNO Slno, " & _
            "    (NVL (eclaimfullypaid.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (eclaimfullypaid.Netamount, 0) PaidAmount, " & _
            "    0 RejectedAmt " & _
            "    ,eclaimfullypaid.BILLNO eBILLNO " & _
            ",eclaimfullypaid.inssubno,eclaimfullypaid.ACTIVITYID " & _
            "  FROM  " & _
            "    PBILLMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimfullypaid " & _
            "  WHERE eclaimfullypaid.BILLNO= SUBSTR (PBILLMAST.BMC_SLNO, 1, 4) || PBILLMAST.BM_NO " & _
            "  AND eclaimfullypaid.rem_no                    = eclaimremitance.rem_no " & _
            "  AND eclaimfullypaid.MODULE                    = 'PBL' "
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND PBILLMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND PBILLMAST.DO_CODE                         = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND PBILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND PBILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' BILLMAST uses the same column names as PBILLMAST, but only claim rows with module
            ' 'BIL' join to it. The same bill key can therefore appear under both tables without
            ' mixing.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT  " & _
            "    BILLMAST.BM_NO InvoiceNo, " & _
            "    BILLMAST.BMC_SLNO Slno, " & _
            "    (NVL (ECLAIMDENIAL.COPAY, 0) + NVL (ECLAIMDENIAL.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (ECLAIMDENIAL.COPAY, 0) PaidAmount, " & _
            "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt " & _
            "    ,ECLAIMDENIAL.BILLNO eBILLNO " & _
            ",eclaimdenial.inssubno,eclaimdenial.ACTIVITYID " & _
            "  FROM  " & _
            "    BILLMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimdenial " & _
            "  WHERE ECLAIMDENIAL.BILLNO = SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO " & _
            "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no " & _
            "  AND ECLAIMDENIAL.MODULE                = 'BIL' "
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND BILLMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND BILLMAST.DO_CODE                        = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' This is the fully paid counterpart for BILLMAST, under module 'BIL'.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT " & _
            "    BILLMAST.BM_NO InvoiceNo, " & _
            "    BILLMAST.BMC_SLNO Slno, " & _
            "    (NVL (eclaimfullypaid.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (eclaimfullypaid.Netamount, 0) PaidAmount, " & _
            "    0 RejectedAmt " & _
            "    ,eclaimfullypaid.BILLNO eBILLNO " & _
            ",eclaimfullypaid.inssubno,eclaimfullypaid.ACTIVITYID " & _
            "  FROM  " & _
            "    BILLMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimfullypaid " & _
            "  WHERE eclaimfullypaid.BILLNO =SUBSTR (BILLMAST.BMC_SLNO, 1, 4) || BILLMAST.BM_NO" & _
            "  AND eclaimfullypaid.rem_no                = eclaimremitance.rem_no " & _
            "  AND eclaimfullypaid.MODULE                = 'BIL' "
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND BILLMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND BILLMAST.DO_CODE                        = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND BILLMAST.BMD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND BILLMAST.BMD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The ReceiptMAST branches build the key from RPC_SLNO and RP_NO, use RPD_DATE as the
            ' bill date and match module 'OPR'.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT  " & _
            "    ReceiptMAST.RP_NO InvoiceNo, " & _
            "    ReceiptMAST.RPC_SLNO Slno, " & _
            "    (NVL (ECLAIMDENIAL.COPAY, 0) + NVL (ECLAIMDENIAL.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (ECLAIMDENIAL.COPAY, 0) PaidAmount, " & _
            "    NVL (ECLAIMDENIAL.NETAMOUNT, 0) RejectedAmt " & _
            "    ,ECLAIMDENIAL.BILLNO eBILLNO " & _
            ",inssubno,eclaimdenial.ACTIVITYID " & _
            "  FROM  " & _
            "    ReceiptMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimdenial " & _
            "  WHERE ECLAIMDENIAL.BILLNO= SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO " & _
            "  AND eclaimdenial.rem_no                = eclaimremitance.rem_no " & _
            "  AND ECLAIMDENIAL.MODULE                = 'OPR' "
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND ReceiptMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND ReceiptMAST.DO_CODE                = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' This last branch is the fully paid counterpart for ReceiptMAST. After its filters no
            ' further placeholders are appended.
            Sqlstring = Sqlstring + "  UNION ALL " & _
            "  SELECT  " & _
            "    ReceiptMAST.RP_NO InvoiceNo, " & _
            "    ReceiptMAST.RPC_SLNO Slno, " & _
            "    (NVL (eclaimfullypaid.NETAMOUNT, 0)) Claimed, " & _
            "    NVL (eclaimfullypaid.Netamount, 0) PaidAmount, " & _
            "    0 RejectedAmt " & _
            "    ,eclaimfullypaid.BILLNO eBILLNO " & _
            ",eclaimfullypaid.inssubno,eclaimfullypaid.ACTIVITYID " & _
            "  FROM  " & _
            "    ReceiptMAST, " & _
            "    eclaimremitance, " & _
            "    eclaimfullypaid " & _
            "  WHERE eclaimfullypaid.BILLNO = SUBSTR (ReceiptMAST.RPC_SLNO, 1, 4) || ReceiptMAST.RP_NO " & _
            "  AND eclaimfullypaid.rem_no                = eclaimremitance.rem_no " & _
            "  AND eclaimfullypaid.MODULE                = 'OPR' "
            If cgHo = "Y" Then
                Sqlstring = Sqlstring + " AND ReceiptMAST.MH_CODE  = ?"
                objcmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            If Docode <> "" Then
                Sqlstring = Sqlstring + "  AND ReceiptMAST.DO_CODE                    = ? "
                objcmd.Parameters.AddWithValue("?", Docode)
            End If
            If SelCriter = "REM" Then
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ECLAIMREMITANCE.SUBMISSIONDATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                Sqlstring = Sqlstring + "  AND ReceiptMAST.RPD_DATE >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                Sqlstring = Sqlstring + "  AND ReceiptMAST.RPD_DATE <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' The first parenthesis closes the unaliased inner union, and the second closes the
            ' WITH clause.
            Sqlstring = Sqlstring + "  )) "
            ' rank() partitions by eBILLNO and ACTIVITYID and orders by RejectedAmt ascending,
            ' then ACTIVITYID, then inssubno descending; the DESC applies to inssubno alone. Take
            ' denial rows rejecting 50 and 20 for one activity: 20 ranks 1 and 50 ranks 2, so only
            ' 20 is kept. If that activity also has a fully paid row, its 0 ranks 1 and both
            ' denial rows are dropped. Tied rows share rank 1, so all of them survive.
            Sqlstring = Sqlstring + "select invoiceno," & _
            "Billno," & _
            "NetAmount," & _
            "Copay," & _
            "Rej " & _
            "FROM rnkdata " & _
            " WHERE " & _
            "   (rnk=1 or Rej=0 ) " & _
            " ORDER BY Billno"


            ' The command text is set only after every placeholder and parameter is in place. With
            ' both filters on, the query carries twenty positional parameters, alternating MH_CODE
            ' and DO_CODE values branch by branch.
            objcmd.CommandText = Sqlstring

            ' DataTable.Load reads the reader to its end, and the Using closes the reader before
            ' the connection closes.
            Using dr = objcmd.ExecuteReader()
                dtInsv.Load(dr)
            End Using

            ' This close runs only on success. When an error skips it, the Finally still disposes
            ' the connection.
            dbc.Close()

            Return dtInsv
        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the
            ' request's raw URL. Reading Request here means this logging also needs a live web
            ' request.
            objDBCon.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' VB names are case-insensitive, so this is Sqlstring. It holds the SQL built up to
            ' the failure, or "" if the failure came before assembly began.
            objDBCon.SaveTextToFile(sqlstring, , "", "")
            ' On failure callers get Nothing rather than an empty table, so they must check for it
            ' before reading rows.
            Return Nothing
        Finally
            ' This runs on both paths, and disposing the connection also closes it if the Catch
            ' path left it open.
            objcmd.Dispose()
            dbc.Dispose()
        End Try
    End Function
End Class
