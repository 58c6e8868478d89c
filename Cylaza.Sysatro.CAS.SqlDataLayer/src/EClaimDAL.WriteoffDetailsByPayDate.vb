' Fetches the e-claim write-off rows for one customer and one exact payment date-time, and returns
' them as a DataTable. The module code picks which bill or receipt master table the rows are
' joined to. Every branch selects the same output columns: each joins the denial detail and header
' on bill and remittance number, then the master row, the patient and an optional salutation.
' Values are bound to positional OleDb "?" placeholders, so the order of the AddWithValue calls
' must follow the order of the placeholders in the text. On any error the method logs and returns
' Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.OracleClient
Imports System.Data
Imports System.Globalization
Imports System.Web
Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Modules must be exactly "BIL", "IPC", "OPC", "PBL" or "OPR". hosmulti adds a hospital filter
    ''' only when it equals "Y" exactly, so "y" or Nothing skip it. The result has one row per bill,
    ''' remittance and reference combination, with the write-off summed.
    ''' </summary>
    Function Getwriteoffdetails(ByVal Modules As String, ByVal billcustcode As String, ByVal pdate As Date, ByVal hosmulti As String, ByVal MHCode As String) As DataTable
        ' Supplies both the connection string and the log writer used in the Catch block.
        Dim objAppSettings As New AppSettings
        Dim objDatabase As OleDbConnection = New OleDbConnection
        Dim objCmdSelect As OleDbCommand = New OleDbCommand
        Dim dataTableObj As DataTable = New DataTable
        Dim strSqlQry As String = ""
        Try
            objDatabase.ConnectionString = objAppSettings.GetConnectionString()
            objDatabase.Open()
            objCmdSelect.Connection = objDatabase

            ' Every branch returns the same aliases (BILLNO through CN_CODE), so a caller reads
            ' the rows the same way whatever the module.
            If Modules = "BIL" Then
                ' The master number is characters 5 to 14 of the stored bill number. For a stored
                ' value "ABCD0000012345", BILLNO is "0000012345" and ACT_BILLNO keeps the full
                ' string. NVL inside SUM counts a null write-off as 0.
                strSqlQry = " Select substr(ECLAIMDENIAL.BILLNO,5,10) BILLNO, ECLAIMDENIAL.BILLNO ACT_BILLNO,Eclaimdenial.REFERENCENO REFERENCENO,sum(nvl(Eclaimdenial.ECLAIMWRITEOFF,0))  Writeoffamt,Eclaimdenial.BILLDATE BILLDATE,Eclaimdenial.PT_NO PT_NO,SALUTATION.SAC_ALIAS,InitCap(patient.PTC_ptNAME) PTC_NAME,BILLMAST.BMC_SLNO Bmcslno,ECLAIMDENIALMAST.PAYDATE PAYDATE,Eclaimdenial.REM_NO  REM_NO,BILLMAST.OU_CODE OU_CODE,BILLMAST.CN_CODE  CN_CODE from   "
                ' Only details with a non-zero write-off, under a header of this module, are kept.
                ' The (+) outer join keeps patients who have no salutation, with SAC_ALIAS null.
                strSqlQry += " Eclaimdenial,billmast,ECLAIMDENIALMAST,patient , SALUTATION   where  (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) <> 0 AND ECLAIMDENIALMAST.MODULE='BIL' AND ECLAIMDENIALMAST.BILLNO=Eclaimdenial.BILLNO and " _
           & " ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE  "
                ' The number alone may repeat across masters, so the first four characters of the
                ' serial number must also match the header's bill prefix ("ABCD" in the example
                ' above). Only rows with PRPC_WRITEOFF = 'N' are returned.
                strSqlQry = strSqlQry & " and BILLMAST.BM_NO =substr(ECLAIMDENIAL.BILLNO,5,10) and SUBSTR (billmast.bmc_slno, 1, 4)=SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) AND Eclaimdenial.PRPC_WRITEOFF = 'N' " _
           & " AND BILLMAST.CU_CODE = ? and patient.pt_no=Eclaimdenial.pt_no  "
                ' This is the first placeholder in this branch, the CU_CODE one. A Nothing
                ' argument is sent as an empty string.
                objCmdSelect.Parameters.AddWithValue("?", If(billcustcode, ""))
                ' The hospital placeholder follows CU_CODE in the text, so its parameter is added
                ' after the customer code.
                If hosmulti = "Y" Then
                    strSqlQry = strSqlQry & "AND billmast.mh_code=? "
                    objCmdSelect.Parameters.AddWithValue("?", If(MHCode, ""))
                End If
                ' PAYDATE is compared for exact equality including the time, so pdate must carry
                ' the stored time; for example 14:30:00 is written as "02:30:00 PM" to fit the
                ' hh:mi:ss AM mask. The AM/PM designator comes from the invariant culture so that
                ' Oracle accepts it.
                strSqlQry = strSqlQry & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & pdate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                ' Every selected column that is not summed appears here, so Oracle accepts the SUM
                ' and each distinct bill, remittance and reference combination becomes one row.
                strSqlQry = strSqlQry & " GROUP BY Eclaimdenial.BILLNO,SALUTATION.SAC_ALIAS,patient.PTC_ptNAME,Eclaimdenial.BILLDATE,Eclaimdenial.PT_NO,BILLMAST.BMC_SLNO,ECLAIMDENIALMAST.PAYDATE,Eclaimdenial.REM_NO,BILLMAST.OU_CODE,BILLMAST.CN_CODE,Eclaimdenial.REFERENCENO "
            ElseIf Modules = "IPC" Then
                ' OU_CODE comes from a scalar subquery on ipparam. Its "?" sits in the SELECT
                ' list, before the CU_CODE placeholder.
                strSqlQry = " Select substr(ECLAIMDENIAL.BILLNO,5,10) BILLNO, ECLAIMDENIAL.BILLNO ACT_BILLNO,Eclaimdenial.REFERENCENO REFERENCENO,sum(nvl(Eclaimdenial.ECLAIMWRITEOFF,0))  Writeoffamt,Eclaimdenial.BILLDATE BILLDATE,Eclaimdenial.PT_NO PT_NO,SALUTATION.SAC_ALIAS,InitCap(patient.PTC_ptNAME) PTC_NAME,DISBILLMAST.DMC_SLNO Bmcslno,ECLAIMDENIALMAST.PAYDATE PAYDATE,Eclaimdenial.REM_NO  REM_NO, (select OU_CODE from ipparam  where MH_CODE=?) OU_CODE,DISBILLMAST.CN_CODE  CN_CODE from   "
                ' It must be added before the customer code to line up with that earlier
                ' placeholder. A missing session value becomes Nothing from CStr and is then sent
                ' as an empty string.
                objCmdSelect.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                strSqlQry = strSqlQry & " Eclaimdenial,DISBILLMAST,ECLAIMDENIALMAST,patient , SALUTATION  where  (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) <> 0 AND ECLAIMDENIALMAST.MODULE='IPC' AND ECLAIMDENIALMAST.BILLNO=Eclaimdenial.BILLNO and " _
           & " ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE "
                strSqlQry = strSqlQry & " and DISBILLMAST.DM_NO =substr(ECLAIMDENIAL.BILLNO,5,10) and SUBSTR (DISBILLMAST.dmc_slno, 1, 4)=SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) AND Eclaimdenial.PRPC_WRITEOFF = 'N' " _
           & " AND DISBILLMAST.CU_CODE = ? and patient.pt_no=Eclaimdenial.pt_no  "
                objCmdSelect.Parameters.AddWithValue("?", If(billcustcode, ""))
                If hosmulti = "Y" Then
                    strSqlQry = strSqlQry & "AND disbillmast.mh_code=? "
                    objCmdSelect.Parameters.AddWithValue("?", If(MHCode, ""))
                End If
                strSqlQry = strSqlQry & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & pdate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                ' OU_CODE is left out of the grouping because it comes from the subquery and not
                ' from a joined table.
                strSqlQry = strSqlQry & " GROUP BY Eclaimdenial.BILLNO,SALUTATION.SAC_ALIAS,patient.PTC_ptNAME,Eclaimdenial.BILLDATE,Eclaimdenial.PT_NO,DISBILLMAST.DMC_SLNO,ECLAIMDENIALMAST.PAYDATE,Eclaimdenial.REM_NO,DISBILLMAST.CN_CODE,Eclaimdenial.REFERENCENO "
            ElseIf Modules = "OPC" Then
                ' The OU_CODE subquery reads VW_OPPARAM here, again keyed by the session HoCode
                ' bound first.
                strSqlQry = " Select substr(ECLAIMDENIAL.BILLNO,5,10) BILLNO, ECLAIMDENIAL.BILLNO ACT_BILLNO,Eclaimdenial.REFERENCENO REFERENCENO,sum(nvl(Eclaimdenial.ECLAIMWRITEOFF,0))  Writeoffamt,Eclaimdenial.BILLDATE BILLDATE,Eclaimdenial.PT_NO PT_NO,SALUTATION.SAC_ALIAS,InitCap(patient.PTC_ptNAME) PTC_NAME,OPBILLMAST.OPC_SLNO Bmcslno,ECLAIMDENIALMAST.PAYDATE PAYDATE,Eclaimdenial.REM_NO  REM_NO,(select OPC_OUCODE from VW_OPPARAM where MH_CODE=?) OU_CODE,OPBILLMAST.CN_CODE  CN_CODE from   "
                objCmdSelect.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                strSqlQry = strSqlQry & " Eclaimdenial,OPBILLMAST,ECLAIMDENIALMAST,patient , SALUTATION   where  (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) <> 0 AND ECLAIMDENIALMAST.MODULE='OPC' AND ECLAIMDENIALMAST.BILLNO=Eclaimdenial.BILLNO and " _
              & " ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE "
                strSqlQry = strSqlQry & " and OPBILLMAST.OP_NO =substr(ECLAIMDENIAL.BILLNO,5,10) and SUBSTR (OPBILLMAST.OPC_SLNO, 1, 4)=SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) AND Eclaimdenial.PRPC_WRITEOFF = 'N' " _
           & " AND OPBILLMAST.CU_CODE = ? and patient.pt_no=Eclaimdenial.pt_no  "
                objCmdSelect.Parameters.AddWithValue("?", If(billcustcode, ""))
                If hosmulti = "Y" Then
                    strSqlQry = strSqlQry & "AND opbillmast.mh_code=? "
                    objCmdSelect.Parameters.AddWithValue("?", If(MHCode, ""))
                End If
                strSqlQry = strSqlQry & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & pdate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                strSqlQry = strSqlQry & " GROUP BY Eclaimdenial.BILLNO,SALUTATION.SAC_ALIAS,patient.PTC_ptNAME,Eclaimdenial.BILLDATE,Eclaimdenial.PT_NO,OPBILLMAST.OPC_SLNO,ECLAIMDENIALMAST.PAYDATE,Eclaimdenial.REM_NO,OPBILLMAST.CN_CODE,Eclaimdenial.REFERENCENO "
            ElseIf Modules = "PBL" Then
                ' OU_CODE is taken straight from PBILLMAST and CN_CODE from PC_CNTRCODE. With no
                ' session subquery, the customer code is this branch's first parameter.
                strSqlQry = " Select substr(ECLAIMDENIAL.BILLNO,5,10) BILLNO, ECLAIMDENIAL.BILLNO ACT_BILLNO,Eclaimdenial.REFERENCENO REFERENCENO,sum(nvl(Eclaimdenial.ECLAIMWRITEOFF,0))  Writeoffamt,Eclaimdenial.BILLDATE BILLDATE,Eclaimdenial.PT_NO PT_NO,SALUTATION.SAC_ALIAS,InitCap(patient.PTC_ptNAME) PTC_NAME,PBILLMAST.BMC_SLNO Bmcslno,ECLAIMDENIALMAST.PAYDATE PAYDATE,Eclaimdenial.REM_NO  REM_NO," _
                          & "PBILLMAST.OU_CODE OU_CODE,   PBILLMAST.PC_CNTRCODE  CN_CODE from   "
                strSqlQry = strSqlQry & " Eclaimdenial,PBILLMAST,ECLAIMDENIALMAST,patient , SALUTATION   where  (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) <> 0 AND ECLAIMDENIALMAST.MODULE='PBL' AND ECLAIMDENIALMAST.BILLNO=Eclaimdenial.BILLNO and " _
                        & " ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE "
                strSqlQry = strSqlQry & " and PBILLMAST.BM_NO =substr(ECLAIMDENIAL.BILLNO,5,10) and SUBSTR (PBILLMAST.bmc_slno, 1, 4)=SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) AND Eclaimdenial.PRPC_WRITEOFF = 'N' " _
                 & " AND PBILLMAST.CU_CODE = ? and patient.pt_no=Eclaimdenial.pt_no  "
                objCmdSelect.Parameters.AddWithValue("?", If(billcustcode, ""))
                If hosmulti = "Y" Then
                    strSqlQry = strSqlQry & "AND pbillmast.mh_code=? "
                    objCmdSelect.Parameters.AddWithValue("?", If(MHCode, ""))
                End If
                strSqlQry = strSqlQry & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & pdate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                ' Here OU_CODE and PC_CNTRCODE are plain columns, so they must be grouped.
                strSqlQry = strSqlQry & " GROUP BY Eclaimdenial.BILLNO,SALUTATION.SAC_ALIAS,patient.PTC_ptNAME,Eclaimdenial.BILLDATE,Eclaimdenial.PT_NO,PBILLMAST.BMC_SLNO,ECLAIMDENIALMAST.PAYDATE,Eclaimdenial.REM_NO,PBILLMAST.OU_CODE," _
                           & "   PBILLMAST.PC_CNTRCODE,Eclaimdenial.REFERENCENO "
            ElseIf Modules = "OPR" Then
                ' The receipt master supplies the serial and contract code, and OU_CODE is looked
                ' up the same way as in OPC.
                strSqlQry = " Select substr(ECLAIMDENIAL.BILLNO,5,10) BILLNO, ECLAIMDENIAL.BILLNO ACT_BILLNO,Eclaimdenial.REFERENCENO REFERENCENO,sum(nvl(Eclaimdenial.ECLAIMWRITEOFF,0))  Writeoffamt,Eclaimdenial.BILLDATE BILLDATE,Eclaimdenial.PT_NO PT_NO,SALUTATION.SAC_ALIAS,InitCap(patient.PTC_ptNAME) PTC_NAME,RECEIPTMAST.RPC_SLNO Bmcslno,ECLAIMDENIALMAST.PAYDATE PAYDATE,Eclaimdenial.REM_NO  REM_NO,(select OPC_OUCODE from VW_OPPARAM where MH_CODE=?) OU_CODE,RECEIPTMAST.CN_CODE  CN_CODE from   "
                objCmdSelect.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                strSqlQry = strSqlQry & " Eclaimdenial,RECEIPTMAST,ECLAIMDENIALMAST,patient , SALUTATION  where  (NVL (Eclaimdenial.ECLAIMWRITEOFF, 0)) <> 0 AND ECLAIMDENIALMAST.MODULE='OPR' AND ECLAIMDENIALMAST.BILLNO=Eclaimdenial.BILLNO and " _
           & " ECLAIMDENIALMAST.REM_NO = Eclaimdenial.REM_NO AND SALUTATION.SA_CODE(+) = PATIENT.SA_CODE "
                strSqlQry = strSqlQry & " and RECEIPTMAST.RP_NO =substr(ECLAIMDENIAL.BILLNO,5,10) and SUBSTR (RECEIPTMAST.RPC_SLNO, 1, 4)=SUBSTR (ECLAIMDENIALMAST.BILLNO, 1, 4) AND Eclaimdenial.PRPC_WRITEOFF = 'N' " _
          & " AND RECEIPTMAST.CU_CODE = ? and patient.pt_no=Eclaimdenial.pt_no  "
                objCmdSelect.Parameters.AddWithValue("?", If(billcustcode, ""))
                If hosmulti = "Y" Then
                    strSqlQry = strSqlQry & "AND RECEIPTMAST.mh_code=? "
                    objCmdSelect.Parameters.AddWithValue("?", If(MHCode, ""))
                End If
                strSqlQry = strSqlQry & " AND (ECLAIMDENIALMAST.PAYDATE) = To_date('" & pdate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & " ' ,'dd/MM/yyyy hh:mi:ss AM') "
                strSqlQry = strSqlQry & " GROUP BY Eclaimdenial.BILLNO,SALUTATION.SAC_ALIAS,patient.PTC_ptNAME,Eclaimdenial.BILLDATE,Eclaimdenial.PT_NO,RECEIPTMAST.RPC_SLNO,ECLAIMDENIALMAST.PAYDATE,Eclaimdenial.REM_NO,RECEIPTMAST.CN_CODE,Eclaimdenial.REFERENCENO "
            End If
            ' For any other Modules value no branch runs and the text stays empty. Executing it
            ' throws, so the method logs and returns Nothing.
            objCmdSelect.CommandText = strSqlQry
            ' Load reads every row into the table. The Using block closes the reader before the
            ' connection is closed.
            Using objOLEDReader As OleDbDataReader = objCmdSelect.ExecuteReader()
                dataTableObj.Load(objOLEDReader)
            End Using
            objDatabase.Close()
            Return dataTableObj
        Catch ex As Exception
            ' The log line records the declaring type, the method name, the exception message and
            ' the current request URL, so HttpContext.Current must exist here as well.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (failure) apart from an empty table, which means the query
            ' ran and matched no rows.
            Return Nothing
        Finally
            ' This block also runs after the Return in the Try block, so the command and
            ' connection are released on both success and failure.
            objCmdSelect.Dispose()
            objDatabase.Dispose()
        End Try
    End Function

End Class
