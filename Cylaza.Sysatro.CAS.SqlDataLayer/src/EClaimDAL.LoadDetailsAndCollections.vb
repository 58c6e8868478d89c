' Reads e-claim remittance lines, a hospital-level flag and receipt collection batch headers from
' an Oracle database through OleDb. Each method opens its own connection from the AppSettings
' connection string, builds SQL with positional ? placeholders, and loads the reader into a
' DataTable. Command and connection are disposed in Finally. On any exception the method logs the
' class name, method name, message and request URL through SaveTextToFile and returns Nothing, so
' callers must test for Nothing.
Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Mediware.CAS.Core

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Returns the denied activity lines for one remittance number, reference number and bill
    ''' number. Fully paid lines for the same keys are added only when SchkRejval is False.
    ''' </summary>
    Public Function LoadDetails(ByVal sRemNo As String, ByVal sRefNo As String, ByVal sBillNo As String, ByVal SchkRejval As Boolean) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            sSql = "   SELECT ROWNUM Slno1, "
            ' PARTITION BY 1 puts every row in one partition, so slno numbers the whole result in
            ' Module, BillNo order. ROWNUM (Slno1) is assigned before the outer ORDER BY, so it
            ' can differ from slno.
            sSql &= "         ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY Module, BillNo) slno, "
            sSql &= "         TRANS_DATE, "
            sSql &= "         FILENAME, "
            sSql &= "         REC_COUNT, "
            sSql &= "         Module, "
            ' Takes up to ten characters starting at position 5. For example, a BillNo of
            ' 'ABCD1234' yields '1234'.
            sSql &= "         SUBSTR (BillNo, 5, 10) BillNo, "
            sSql &= "         TO_CHAR (BillDATE, 'dd/MM/yyyy') BillDATE, "
            sSql &= "         ReferenceNo, "
            sSql &= "         DenialCode,ACTIVITYID, "
            sSql &= "         Cpt_Code, "
            sSql &= "         Copay, "
            sSql &= "         Netamount, "
            sSql &= "         Rej, "
            sSql &= "         INITCAP (DENIAL_DESCR) Denialdesc "
            sSql &= "    FROM (SELECT TRANS_DATE, "
            sSql &= "                 FILENAME, "
            sSql &= "                 REC_COUNT, "
            sSql &= "                 Module, "
            sSql &= "                 BillNo, "
            sSql &= "                 BillDATE, "
            sSql &= "                 ReferenceNo, "
            sSql &= "                   DenialCode,ACTIVITYID, "
            sSql &= "                 Cpt_Code, "
            sSql &= "                 Copay, "
            ' DECODE returns NVL(netamount,0) when netamount plus copay is 0, otherwise the sum.
            ' For example, netamount 100 and copay 20 give 120; both null give 0.
            sSql &= "                 decode((NVL (netamount, 0)   + NVL (copay, 0)),0, NVL (netamount, 0),(NVL (netamount, 0))   + (NVL (copay, 0))) netamount, "
            ' Copay is added and then subtracted, so Rej equals NVL(netamount,0). For example, 100
            ' + 20 - 20 = 100.
            sSql &= "                 ( (NVL (netamount, 0)) + (NVL (copay, 0)) - NVL (Copay, 0)) "
            sSql &= "                    Rej, "
            sSql &= "                 DENIAL_DESCR "
            sSql &= "            FROM Eclaimdenial, ECLAIMDENIALCODE, ECLAIMREMITANCE "

            ' These three placeholders are bound in order by the first three AddWithValue calls.
            ' OleDb matches parameters by position, so the names given to AddWithValue are not
            ' used for binding.
            sSql &= "           WHERE Eclaimdenial.rem_no  = TO_NUMBER(?) "
            sSql &= "           AND     Eclaimdenial.REFERENCENO = ? "
            ' The substring of the stored bill number is compared with a number, so Oracle
            ' converts it implicitly.
            sSql &= "                AND SUBSTR (ECLAIMDENIAL.BILLNO, 5, 10)  = TO_NUMBER(?) "
            objOleDbCommand.Parameters.AddWithValue("@RemNo", sRemNo)
            objOleDbCommand.Parameters.AddWithValue("@RefNo", sRefNo)
            objOleDbCommand.Parameters.AddWithValue("@BillNo", sBillNo)
            sSql &= "                 AND TRIM (Eclaimdenial.DenialCode) = "
            sSql &= "                        TRIM (ECLAIMDENIALCODE.DENIAL_CODE) "
            sSql &= "                 AND Eclaimdenial.rem_no = ECLAIMREMITANCE.rem_no "

            ' The fully paid branch must supply the same 14 columns in the same order as the
            ' denial branch. The outer query takes its column names from the first branch. This
            ' branch fills DenialCode and DENIAL_DESCR with empty strings, sets Rej to 0, and
            ' reports netamount in the Copay position.
            If SchkRejval = False Then
                sSql &= "          UNION ALL "
                sSql &= "          SELECT TRANS_DATE, "
                sSql &= "                 FILENAME, "
                sSql &= "                 REC_COUNT, "
                sSql &= "                 Module, "
                sSql &= "                 BillNo, "
                sSql &= "                 BillDATE, "
                sSql &= "                 ReferenceNo, "
                sSql &= "                 '' DenialCode,ACTIVITYID, "
                sSql &= "                 Cpt_Code, "
                sSql &= "                 NVL (Netamount, 0) Copay, "
                sSql &= "                 NVL (Netamount, 0), "
                sSql &= "                 0 Rej, "
                sSql &= "                 '' DENIAL_DESCR "
                sSql &= "            FROM ECLAIMFULLYPAID, ECLAIMREMITANCE "
                sSql &= "           WHERE     ECLAIMFULLYPAID.rem_no = TO_NUMBER(?) "
                sSql &= "           AND     ECLAIMFULLYPAID.REFERENCENO = ? "
                sSql &= "                AND SUBSTR (ECLAIMFULLYPAID.BILLNO, 5, 10) = TO_NUMBER(?) "
                ' These values bind the second branch's three placeholders. They must be added
                ' after the first three because binding is positional.
                objOleDbCommand.Parameters.AddWithValue("@RemNo2", sRemNo)
                objOleDbCommand.Parameters.AddWithValue("@RefNo2", sRefNo)
                objOleDbCommand.Parameters.AddWithValue("@BillNo2", sBillNo)
                sSql &= "                 AND ECLAIMFULLYPAID.rem_no = ECLAIMREMITANCE.rem_no"
            End If
            ' Closes the inline view, so the ORDER BY sorts the combined UNION ALL rows rather
            ' than one branch.
            sSql &= "       ) "
            sSql &= "ORDER BY Module, BillNo "
            objOleDbCommand.CommandText = sSql
            ' The Using block disposes the reader once DataTable.Load has consumed it.
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            LoadDetails = objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            LoadDetails = Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the Hoc_procColl value from the first row of the hospital table, with null mapped to
    ''' 'N'.
    ''' </summary>
    Public Function GetprocColl() As String
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            sSql = "Select nvl(Hoc_procColl,'N')Hoc_procColl From  hospital"
            objOleDbCommand.CommandText = sSql
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            ' If the hospital table has no rows, Rows(0) throws. The catch block then returns
            ' Nothing instead of a flag.
            GetprocColl = objDataTable.Rows(0).Item(0).ToString
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetprocColl = Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up receipt collection header rows whose RCC_SLNO equals the given batch number. The
    ''' lookup is narrowed to the session's hospital code when multi-hospital mode is on.
    ''' </summary>
    Public Function GetRecpcollectionmastdetl(ByVal batchno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim strMultihospital As String
        Dim sSql As String = ""

        Try
            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()
            ' The GetMultihosp result decides whether a second placeholder and parameter are
            ' appended below.
            strMultihospital = GetMultihosp()
            objOleDbCommand.Connection = objOleDbConnection
            sSql = "Select Rcc_Slno,Rc_No,Rcd_Date,cu_code From Recpcollectionmast Where RCC_SLNO = ? "
            objOleDbCommand.Parameters.AddWithValue("@BatchNo", batchno)
            If strMultihospital = "Y" Then
                sSql &= " AND Recpcollectionmast.mh_code= ? "
                ' The trimmed HoCode session value fills the second placeholder, matching the
                ' order of the ? marks. If the session holds no HoCode, ToString on Nothing
                ' throws, and the method returns Nothing.
                objOleDbCommand.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            objOleDbCommand.CommandText = sSql
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            GetRecpcollectionmastdetl = objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing on any failure, including a failed connection or a failed session
            ' lookup.
            GetRecpcollectionmastdetl = Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
End Class
