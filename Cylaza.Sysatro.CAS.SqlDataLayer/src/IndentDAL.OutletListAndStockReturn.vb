' Searches active outlets by code, alias or description, and lists medicines for a store and
' outlet with either their outstanding issued quantity or their on-hand stock, reading an Oracle
' database over OleDb. The two functions are independent. Each opens its own connection from
' AppSettings and builds the SQL text piece by piece, adding positional ? parameters in the same
' order as their placeholders. Each then loads the reader into a DataTable and disposes the
' command and connection in Finally. Both narrow rows by hospital code only when
' GetHospitalSettings().CentralHospital is true. On any exception both log through SaveTextToFile
' and return Nothing rather than an empty table, so callers must test for Nothing.
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.AppSession
Imports Cylaza.Sysatro.CAS.Core.Utility
Imports Cylaza.Sysatro.CAS.SqlDataLayer.Audit


Partial Public Class IndentDAL

#Region "GetJOutletList"
    ''' <summary>
    ''' Returns up to 50 active outlets whose code, alias or description contains sWord, ignoring
    ''' case, ordered by description. Cmodule picks the source: PS reads store joined to pstparam
    ''' and returns st_code, stc_ALIAS and stc_DESC. BL and PB keep only outlets with an active bill
    ''' counter or pharmacy row, and any other value reads OUTLET alone. Every non-PS branch returns
    ''' OU_CODE, OUC_ALIAS and OUC_DESC, so callers reading columns by name must know which module
    ''' they asked for. AssignedOutletsOnly = "Y" limits rows to those assigned to UserCode in
    ''' ASSIGN_OUTLET.
    ''' </summary>
    Public Function GetJOutletList(Optional sWord As String = "", Optional MhCode As String = "", Optional Cmodule As String = "", _
                                   Optional UserCode As String = "", Optional AssignedOutletsOnly As String = "") As DataTable


        Dim myAppSettings As New AppSettings
        Dim dtJindent As DataTable
        Dim myOleDbConnection As New Data.OleDb.OleDbConnection
        Dim myOleDbCommand As New Data.OleDb.OleDbCommand
        Dim myOleDbDataReader As Data.OleDb.OleDbDataReader
        Dim sSqlQuery As String = ""
        Dim sSuppList As String = ""

        dtJindent = New DataTable

        Try

            myOleDbConnection.ConnectionString = myAppSettings.GetConnectionString()
            myOleDbConnection.Open()

            ' Refreshes the class-level sClinicalUser from settings as a side effect; the query
            ' built below does not read it.
            sClinicalUser = myAppSettings.GetClinicalUser
            myOleDbCommand.Connection = myOleDbConnection

            ' OleDb binds ? placeholders by position, not by name, so in every branch each
            ' AddWithValue must follow the SQL fragment holding its placeholder. Moving a fragment
            ' without its parameter shifts every later value onto the wrong condition.
            If Cmodule = "PS" Then
                sSqlQuery = "SELECT store.st_code, "
                sSqlQuery = sSqlQuery & "  store.stc_ALIAS, "
                sSqlQuery = sSqlQuery & "  initcap(store.stc_DESC) stc_DESC "
                sSqlQuery = sSqlQuery & "FROM store, "
                sSqlQuery = sSqlQuery & "  pstparam "
                ' ASSIGN_OUTLET is added to the FROM list here and joined in the WHERE below; both
                ' checks of AssignedOutletsOnly use the same test, so the table is never listed
                ' without its join condition.
                If AssignedOutletsOnly = "Y" Then
                    sSqlQuery = sSqlQuery & " ,ASSIGN_OUTLET "
                End If
                sSqlQuery = sSqlQuery & "WHERE store.stc_STATUS = 'Y' "
                sSqlQuery = sSqlQuery & "AND store.st_code      =pstparam.st_code "
                If GetHospitalSettings().CentralHospital Then
                    sSqlQuery = sSqlQuery & "AND pstparam.psc_mhcode=? "
                    ' A Nothing MhCode is sent as an empty string rather than as a null parameter.
                    myOleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
                End If

                If AssignedOutletsOnly = "Y" Then
                    sSqlQuery = sSqlQuery & "AND ASSIGN_OUTLET.US_CODE     = ?"
                    myOleDbCommand.Parameters.AddWithValue("?", If(UserCode, ""))
                    ' In this branch the assignment link runs from pstparam.st_code to
                    ' ASSIGN_OUTLET.OUC_STCODE, not through OU_CODE as in the other branches.
                    sSqlQuery = sSqlQuery & " AND PSTPARAM.ST_CODE          = ASSIGN_OUTLET.OUC_STCODE "
                End If
                sSqlQuery = sSqlQuery & "AND (UPPER(store.st_CODE) LIKE '%' || ? || '%' "
                ' sWord is upper-cased and compared with UPPER() columns, so matching ignores
                ' case; the same value is bound three times because each LIKE has its own
                ' placeholder. A Nothing sWord makes ToUpper throw, which ends in the Catch and a
                ' Nothing result.
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                sSqlQuery = sSqlQuery & "OR UPPER(stc_ALIAS) LIKE '%' || ? || '%' "
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                sSqlQuery = sSqlQuery & "OR UPPER(stc_DESC) LIKE '%' || ? || '%') "
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                sSqlQuery = sSqlQuery & "ORDER BY store.stc_desc"
            ElseIf Cmodule = "BL" Then
                sSqlQuery = " SELECT OUTLET.OU_CODE, OUTLET.OUC_ALIAS,  initcap(OUTLET.OUC_DESC) OUC_DESC "
                sSqlQuery = sSqlQuery & "    FROM OUTLET,BILLCOUNTER "
                If AssignedOutletsOnly = "Y" Then
                    sSqlQuery = sSqlQuery & ",ASSIGN_OUTLET"
                End If
                sSqlQuery = sSqlQuery & "   WHERE OUTLET.OU_CODE=BILLCOUNTER.OU_CODE AND OUTLET.OUC_STATUS = 'Y' AND BILLCOUNTER.BCC_STATUS='Y'  "
                If GetHospitalSettings().CentralHospital Then
                    sSqlQuery = sSqlQuery & "  AND OUC_MHCODE = ? "
                    myOleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                ' Here the search placeholders come before the ASSIGN_OUTLET ones in the text, so
                ' the three sWord values are added before UserCode, the reverse of the PS branch.
                sSqlQuery = sSqlQuery & "         AND (UPPER(OUTLET.OU_CODE) LIKE '%' || ? || '%' OR UPPER(OUC_ALIAS) LIKE '%' || ? || '%' OR UPPER(OUC_DESC) LIKE '%' || ? || '%') "
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                If AssignedOutletsOnly = "Y" Then
                    sSqlQuery = sSqlQuery & "AND ASSIGN_OUTLET.US_CODE     = ?"
                    myOleDbCommand.Parameters.AddWithValue("?", If(UserCode, ""))
                    sSqlQuery = sSqlQuery & " AND OUTLET.OU_CODE          = ASSIGN_OUTLET.OU_CODE "
                    ' Cmodule is "BL" inside this branch, so the OUC_CMODULE filter is always
                    ' applied whenever assigned outlets are requested.
                    If Cmodule.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & " and ASSIGN_OUTLET.OUC_CMODULE=? "
                        myOleDbCommand.Parameters.AddWithValue("?", Cmodule.Trim())
                    End If
                End If
                sSqlQuery = sSqlQuery & "ORDER BY  OUTLET.OUC_DESC  "
            ElseIf Cmodule = "PB" Then
                ' Same shape as BL with PHARMACY in place of BILLCOUNTER: an outlet qualifies only
                ' with a pharmacy row whose PHC_STATUS is 'Y'.
                sSqlQuery = " SELECT OUTLET.OU_CODE, OUTLET.OUC_ALIAS,  initcap(OUTLET.OUC_DESC) OUC_DESC "
                sSqlQuery = sSqlQuery & "    FROM OUTLET,PHARMACY "
                If AssignedOutletsOnly = "Y" Then
                    sSqlQuery = sSqlQuery & ",ASSIGN_OUTLET"
                End If
                sSqlQuery = sSqlQuery & "   WHERE OUTLET.OU_CODE=PHARMACY.OU_CODE AND OUTLET.OUC_STATUS = 'Y' AND PHARMACY.PHC_STATUS='Y'  "
                If GetHospitalSettings().CentralHospital Then
                    sSqlQuery = sSqlQuery & "  AND OUC_MHCODE = ? "
                    myOleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                sSqlQuery = sSqlQuery & "         AND (UPPER(OUTLET.OU_CODE) LIKE '%' || ? || '%' OR UPPER(OUC_ALIAS) LIKE '%' || ? || '%' OR UPPER(OUC_DESC) LIKE '%' || ? || '%') "
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                If AssignedOutletsOnly = "Y" Then
                    sSqlQuery = sSqlQuery & "AND ASSIGN_OUTLET.US_CODE     = ?"
                    myOleDbCommand.Parameters.AddWithValue("?", If(UserCode, ""))
                    sSqlQuery = sSqlQuery & " AND OUTLET.OU_CODE          = ASSIGN_OUTLET.OU_CODE "
                    If Cmodule.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & " and ASSIGN_OUTLET.OUC_CMODULE=? "
                        myOleDbCommand.Parameters.AddWithValue("?", Cmodule.Trim())
                    End If
                End If
                sSqlQuery = sSqlQuery & "ORDER BY  OUTLET.OUC_DESC  "
            Else
                ' Fallback for every other Cmodule, including the empty default. With an empty
                ' module the ASSIGN_OUTLET.OUC_CMODULE check below is skipped, so all of the
                ' user's assignments count.
                sSqlQuery = " SELECT OUTLET.OU_CODE, OUTLET.OUC_ALIAS,  initcap(OUTLET.OUC_DESC) OUC_DESC "
                sSqlQuery = sSqlQuery & "    FROM OUTLET "
                If AssignedOutletsOnly = "Y" Then
                    sSqlQuery = sSqlQuery & ",ASSIGN_OUTLET"
                End If
                sSqlQuery = sSqlQuery & "   WHERE     OUTLET.OUC_STATUS = 'Y'  "
                If GetHospitalSettings().CentralHospital Then
                    sSqlQuery = sSqlQuery & "  AND OUC_MHCODE = ? "
                    myOleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
                End If
                sSqlQuery = sSqlQuery & "         AND (UPPER(OUTLET.OU_CODE) LIKE '%' || ? || '%' OR UPPER(OUC_ALIAS) LIKE '%' || ? || '%' OR UPPER(OUC_DESC) LIKE '%' || ? || '%') "
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                myOleDbCommand.Parameters.AddWithValue("?", sWord.ToUpper())
                If AssignedOutletsOnly = "Y" Then
                    sSqlQuery = sSqlQuery & "AND ASSIGN_OUTLET.US_CODE     = ?"
                    myOleDbCommand.Parameters.AddWithValue("?", If(UserCode, ""))
                    sSqlQuery = sSqlQuery & " AND OUTLET.OU_CODE          = ASSIGN_OUTLET.OU_CODE "
                    If Cmodule.Trim.Length <> 0 Then
                        sSqlQuery = sSqlQuery & " and ASSIGN_OUTLET.OUC_CMODULE=? "
                        myOleDbCommand.Parameters.AddWithValue("?", Cmodule.Trim())
                    End If
                End If
                ' NS, DT and MD further restrict to outlets of type N, D or M with OUC_OUTLET =
                ' 'Y'. These conditions carry no parameter, so appending them after the bound ones
                ' leaves the ? order intact.
                If Cmodule = "NS" Then
                    sSqlQuery = sSqlQuery & " and OUC_TYPE='N' and OUC_OUTLET='Y' "
                End If
                If Cmodule = "DT" Then
                    sSqlQuery = sSqlQuery & " and OUC_TYPE='D' and OUC_OUTLET='Y' "
                End If
                If Cmodule = "MD" Then
                    sSqlQuery = sSqlQuery & " and OUC_TYPE='M' and OUC_OUTLET='Y' "
                End If
                sSqlQuery = sSqlQuery & "ORDER BY  OUTLET.OUC_DESC  "
            End If
            ' ROWNUM is assigned before an ORDER BY at the same query level, so the ordered query
            ' is wrapped and the cap taken outside it. This yields the first 50 by description
            ' rather than 50 arbitrary rows.
            sSqlQuery = "SELECT * FROM (" & sSqlQuery & ") WHERE ROWNUM <= 50"


            myOleDbCommand.CommandText = sSqlQuery
            myOleDbDataReader = myOleDbCommand.ExecuteReader()
            ' Using disposes the reader once Load has pulled every row; the connection is closed
            ' explicitly on success and disposed in Finally on every path.
            Using myOleDbDataReader
                dtJindent.Load(myOleDbDataReader)
            End Using
            myOleDbConnection.Close()
            Return dtJindent
        Catch ex As Exception

            ' Logs the class name, method name, exception message and the current request's raw
            ' URL.
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                               & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                               & " , " & "Exception: " & ex.Message & " " _
                                               & "Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            ' Failure returns Nothing, distinct from the empty DataTable returned when nothing
            ' matches.
            Return Nothing
        Finally
            myOleDbCommand.Dispose()
            myOleDbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "MedStockReturnFromStore"
    ''' <summary>
    ''' Lists medicines for a store and outlet in one of two shapes chosen by the case-sensitive
    ''' Mode. "N" sums the outstanding issued quantity per medicine from SISMEDDETL. "Y" lists
    ''' active medicines linked to the store in MEDSTORE, with outlet stock from PHAMEDDETL plus
    ''' rate, tax, pack and category details. MedWord and MedCat optionally narrow the rows by
    ''' description fragment and category code. Any other Mode throws inside the Try and so yields
    ''' Nothing after logging.
    ''' </summary>
    Public Function MedStockReturnFromStore(Str_StoreCode As String, Str_OuCode As String, Mode As String, Optional MedCat As String = "", Optional MedWord As String = "") As DataTable
        Dim dt As New DataTable
        Dim myAppSettings As New AppSettings
        Dim myOleDbCommand As New Data.OleDb.OleDbCommand
        Dim myOleDbConnection As New Data.OleDb.OleDbConnection
        Dim sSqlQuery As String = ""
        Try
            myOleDbConnection.ConnectionString = myAppSettings.GetConnectionString()
            myOleDbConnection.Open()
            myOleDbCommand.Connection = myOleDbConnection
            If Mode = "N" Then
                ' ROW_NUMBER over one constant partition numbers the grouped rows 1, 2, 3 and so
                ' on in description order, giving LBLSLNO a serial number for display.
                sSqlQuery = "  SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY ITC_DESC) LBLSLNO, "
                sSqlQuery = sSqlQuery & "IT_CODE MedCode,ITC_DESC MedDesc,    ITC_ALIAS  MedAlias,MCC_DESC,MC_CODE,QTY FROM ( "
                ' Net quantity per line is SIN_QTY minus SIN_RETQTY, with a null return counted as
                ' 0; MIN only lets the descriptive columns pass the GROUP BY on IT_CODE. Example:
                ' a line of 10 issued with 4 returned and a line of 6 with none returned sum to 6
                ' + 6 = 12.
                sSqlQuery = sSqlQuery & "SELECT  MEDDESC.IT_CODE,Min (MEDDESC.ITC_ALIAS)ITC_ALIAS,Min(MEDDESC.ITC_DESC)ITC_DESC,Min(MCC_DESC)MCC_DESC,Min(MEDCATEGORY.MC_CODE)MC_CODE, SUM(SISMEDDETL.SIN_QTY - NVL (SISMEDDETL.SIN_RETQTY, 0))as QTY "
                sSqlQuery = sSqlQuery & "FROM MEDDESC, SISMEDDETL,MEDCATEGORY         "
                sSqlQuery = sSqlQuery & "WHERE  MEDDESC.IT_CODE = SISMEDDETL.IT_CODE "
                sSqlQuery = sSqlQuery & "AND MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE "
                sSqlQuery = sSqlQuery & "AND SISMEDDETL.ST_CODE = ? "
                myOleDbCommand.Parameters.AddWithValue("?", If(Str_StoreCode, ""))
                sSqlQuery = sSqlQuery & "AND SISMEDDETL.OU_CODE = ? "
                myOleDbCommand.Parameters.AddWithValue("?", If(Str_OuCode, ""))
                If GetHospitalSettings().CentralHospital Then
                    sSqlQuery = sSqlQuery & "AND SISMEDDETL.SIC_MHCODE = ? "
                    ' The hospital code comes from the session key HoCode, not from an argument;
                    ' if that key is absent, ToString on Nothing throws and the method returns
                    ' Nothing.
                    myOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                End If
                ' A Nothing MedWord throws on Trim and ends in the Catch; MedCat below is tested
                ' with IsNothing first.
                If (MedWord.Trim.Length > 0) Then
                    sSqlQuery = sSqlQuery & " AND UPPER(MEDDESC.ITC_DESC) like '%' || ? || '%'"
                    myOleDbCommand.Parameters.AddWithValue("?", MedWord.ToUpper())
                End If
                If (Not IsNothing(MedCat) AndAlso MedCat.Trim.Length > 0) Then
                    ' The single placeholder binds the whole upper-cased MedCat as one value, so
                    ' IN (?) matches only a category code equal to that entire string; a
                    ' comma-separated list is compared as one literal.
                    sSqlQuery = sSqlQuery & " AND UPPER(MEDDESC.MC_CODE) IN (?) "
                    myOleDbCommand.Parameters.AddWithValue("?", MedCat.ToUpper())
                End If
                ' Only lines with something left count: 5 issued and 5 returned gives 0, so the
                ' line is dropped. Lines with SIC_CANCEL other than 'N' (null counts as 'N') or
                ' SIC_MARK not 'Y' are ignored.
                sSqlQuery = sSqlQuery & "AND (SISMEDDETL.SIN_QTY - NVL (SISMEDDETL.SIN_RETQTY, 0)) > 0 "
                sSqlQuery = sSqlQuery & "AND NVL(SIC_CANCEL,'N')='N' "
                sSqlQuery = sSqlQuery & "AND SIC_MARK = 'Y'   "
                ' Every qualifying detail line enters the sums. The wrap below then keeps the
                ' first 50 medicines by description.
                sSqlQuery = sSqlQuery & "  GROUP BY MEDDESC.IT_CODE)"
                sSqlQuery = sSqlQuery & " ORDER BY MedDesc"
                sSqlQuery = "SELECT * FROM (" & sSqlQuery & ") WHERE ROWNUM <= 50"
            ElseIf Mode = "Y" Then
                sSqlQuery = "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY ITC_DESC) LBLSLNO, "
                sSqlQuery = sSqlQuery & "  MEDDESC.IT_CODE MedCode, "
                sSqlQuery = sSqlQuery & "  MEDDESC.ITC_DESC MedDesc, "
                sSqlQuery = sSqlQuery & "  MEDDESC.ITC_ALIAS MedAlias, "
                sSqlQuery = sSqlQuery & "  MEDCATEGORY.MCC_DESC, "
                sSqlQuery = sSqlQuery & "  MEDCATEGORY.MC_CODE, "
                sSqlQuery = sSqlQuery & "  MEDDESC.ITN_LPRATE, "
                sSqlQuery = sSqlQuery & "  MEDDESC.TX_CODE, "
                ' Null or zero strip and pack sizes become 1, so callers can divide by them:
                ' ITN_PACK null gives 1, 0 gives 1, and 10 stays 10.
                sSqlQuery = sSqlQuery & " DECODE(NVL(MEDDESC.ITN_STRIP,1),0,1,NVL(MEDDESC.ITN_STRIP,1)) ITN_STRIP,"
                sSqlQuery = sSqlQuery & " DECODE(NVL(MEDDESC.ITN_PACK,1),0,1,NVL(MEDDESC.ITN_PACK,1)) ITN_PACK,"
                sSqlQuery = sSqlQuery & "  MEDDESC.ITC_SALTAX, "
                sSqlQuery = sSqlQuery & "  MEDDESC.ITN_MRPACK, "
                sSqlQuery = sSqlQuery & "  MEDDESC.ITN_MRP, "
                sSqlQuery = sSqlQuery & "  TAX.TXC_DESC, "
                sSqlQuery = sSqlQuery & "  TAX.TXN_PURPER, "
                sSqlQuery = sSqlQuery & "  TAX.TXN_SALPER, "
                sSqlQuery = sSqlQuery & "  MEDCATEGORY.MCC_STOCKABLE, "
                sSqlQuery = sSqlQuery & "  MEDCATEGORY.MCC_BATCHRQD, "
                sSqlQuery = sSqlQuery & "  MEDDESC.ITC_BREAKABLE, "
                sSqlQuery = sSqlQuery & "  MEDDESC.ITN_BREAKQTY, "
                ' QTY folds the loose count ITN_LOSSE into ITN_QOH as decimal digits. With a
                ' null or zero ITN_LOSSE, QTY is ITN_QOH. With a whole ITN_QOH, the loose
                ' count is appended after a point: QOH 5 with LOSSE 3 gives 5.3. Otherwise
                ' QOH is added to 0.LOSSE: QOH 5.2 with LOSSE 3 gives 5.2 + 0.3 =
                ' 5.5.
                sSqlQuery = sSqlQuery & "  DECODE (NVL (PHAMEDDETL.ITN_LOSSE, 0), 0, PHAMEDDETL.ITN_QOH,DECODE ( NVL (PHAMEDDETL.ITN_QOH, 0) - TRUNC (NVL (PHAMEDDETL.ITN_QOH, 0)),0, NVL (PHAMEDDETL.ITN_QOH, 0) "
                sSqlQuery = sSqlQuery & "  || '.' "
                sSqlQuery = sSqlQuery & "  || PHAMEDDETL.ITN_LOSSE,TO_NUMBER ( NVL (PHAMEDDETL.ITN_QOH,0))+ TO_NUMBER (0 "
                sSqlQuery = sSqlQuery & "  || '.' "
                sSqlQuery = sSqlQuery & "  || PHAMEDDETL.ITN_LOSSE))) QTY, "
                sSqlQuery = sSqlQuery & "  MEDDESC.CM_CODE "
                sSqlQuery = sSqlQuery & "FROM MEDDESC, "
                sSqlQuery = sSqlQuery & "  TAX, "
                sSqlQuery = sSqlQuery & "  MEDCATEGORY, "
                sSqlQuery = sSqlQuery & "  PHAMEDDETL, "
                sSqlQuery = sSqlQuery & "  MEDSTORE "
                sSqlQuery = sSqlQuery & "WHERE TAX.TX_CODE       = MEDDESC.TX_CODE "
                sSqlQuery = sSqlQuery & "AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
                sSqlQuery = sSqlQuery & "AND PHAMEDDETL.IT_CODE  = MEDDESC.IT_CODE "
                sSqlQuery = sSqlQuery & "AND MEDDESC.IT_CODE     = MEDSTORE.IT_CODE "
                sSqlQuery = sSqlQuery & "AND MEDDESC.ITC_STATUS  = 'Y' "
                ' Medicines are tied to the store only through MEDSTORE, while the stock figures
                ' come from PHAMEDDETL for the outlet.
                sSqlQuery = sSqlQuery & "AND MEDSTORE.ST_CODE = ? "
                myOleDbCommand.Parameters.AddWithValue("?", If(Str_StoreCode, ""))
                sSqlQuery = sSqlQuery & "AND PHAMEDDETL.OU_CODE = ? "
                myOleDbCommand.Parameters.AddWithValue("?", If(Str_OuCode, ""))
                ' Only ITN_QOH is tested, so a row with zero or null QOH is dropped even when
                ' ITN_LOSSE is non-zero.
                sSqlQuery = sSqlQuery & "AND NVL(PHAMEDDETL.ITN_QOH,0)>0 "
                If GetHospitalSettings().CentralHospital Then
                    sSqlQuery = sSqlQuery & "AND PHAMEDDETL.PHC_MHCODE = ? "
                    myOleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                End If
                If (MedWord.Trim.Length > 0) Then
                    sSqlQuery = sSqlQuery & " AND UPPER(MEDDESC.ITC_DESC) like '%' || ? || '%'"
                    myOleDbCommand.Parameters.AddWithValue("?", MedWord.ToUpper())
                End If

                If (Not IsNothing(MedCat) AndAlso MedCat.Trim.Length > 0) Then
                    sSqlQuery = sSqlQuery & " AND UPPER(MEDDESC.MC_CODE) IN (?) "
                    myOleDbCommand.Parameters.AddWithValue("?", MedCat.ToUpper())
                End If
                ' Unlike mode N and GetJOutletList, this result has no 50-row cap and returns
                ' every matching medicine.
                sSqlQuery = sSqlQuery & "ORDER BY MEDDESC.ITC_DESC ASC"
            Else
                ' Thrown inside the Try, so the caller never receives this exception; it is logged
                ' and Nothing is returned.
                Throw New Exception(" Error : Function Argument Stockable has no Value ")

            End If
            myOleDbCommand.CommandText = sSqlQuery
            ' The connection is not closed here; Dispose in Finally releases it on success and
            ' failure alike.
            Using myOleDbDataReader As Data.OleDb.OleDbDataReader = myOleDbCommand.ExecuteReader()
                dt.Load(myOleDbDataReader)
            End Using
            Return dt
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name _
                                               & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                               & " , " & "Exception: " & ex.Message & " " _
                                               & "Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            myOleDbCommand.Dispose()
            myOleDbConnection.Dispose()
        End Try
    End Function
#End Region

End Class
