' Provides the data access for the sterile-services recall workflow and for the item and batch
' lookups used by stock consumption, all as Oracle SQL sent over OleDb. Each method opens and
' disposes its own connection from AppSettings and builds its SQL text by concatenating values
' with single quotes doubled. On error each method logs through SaveTextToFile and returns Nothing
' or False instead of throwing. Recall rows move between two lists through RKC_ACTIONTAKEN and
' RKC_ACTUSCODE: GetRecalledKitsfromCSSD shows rows where both are null, UpdateMarkRecallItems
' sets or clears them, and GetRecallItemForEdit shows rows where both are set. GetBatchList
' depends on GetOutletSettings, which reads the outlet and hospital codes from the web session.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class CssdDAL

#Region "Recall Module"

#Region "Mark Recall"

#Region "Edit Mark Recall"

    ''' <summary>
    ''' Returns the recall edit list, meaning recalls that already have an action and an action user
    ''' recorded, optionally narrowed to one item code and batch.
    ''' </summary>
    Public Function GetRecallItemForEdit(Optional ByVal itcode As String = "", Optional ByVal batchno As String = "") As DataTable

        Dim _AppSettings As New AppSettings

        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand

        Dim dt As New DataTable
        Dim Returndt As DataTable

        Dim sSql As String = ""

        Try

            ' Refreshes the class-level sClinicalUser field as a side effect; the query below does
            ' not read it.
            sClinicalUser = _AppSettings.GetClinicalUser()

            oOleDbConnection.ConnectionString = _AppSettings.GetConnectionString()

            oOleDbConnection.Open()

            oOleDbCommand.Connection = oOleDbConnection


            sSql = sSql & "SELECT RECALLEDKITS.IT_CODE,RECALLEDKITS.STN_SLNO, "
            sSql = sSql & "  meddesc.ITC_DESC, "
            sSql = sSql & "  RECALLEDKITS.ITC_BATCHNO, "
            sSql = sSql & "  RECALLEDKITS.OU_CODE, "
            sSql = sSql & "  RECALLEDKITS.RKC_RECALLREASON,RKD_RECALLDATE,RKC_ACTIONTAKEN,RKC_REMARKS,ITC_DOCNO,ITC_SLNO,ITC_DOCTYPE,  "
            ' STD_ENDTIME is returned as a dd/mm/yyyy string, not a date, so callers get text they
            ' can display but not compare as dates.
            sSql = sSql & "      TO_CHAR(STD_ENDTIME,'DD/MM/YYYY')STD_ENDTIME"
            sSql = sSql & "      FROM RECALLEDKITS,meddesc    "
            ' The (+) puts meddesc on the outer side of the join, so a recall whose item has no
            ' description row still returns, with ITC_DESC null.
            sSql = sSql & "     WHERE RECALLEDKITS.IT_CODE=meddesc.IT_CODE(+) "
            ' These two non-null tests define the edit list; delete mode in UpdateMarkRecallItems
            ' nulls both, which moves the row back to GetRecalledKitsfromCSSD.
            sSql = sSql & "   AND RECALLEDKITS.RKC_ACTIONTAKEN IS NOT NULL "
            sSql = sSql & "   AND RECALLEDKITS.RKC_ACTUSCODE IS NOT NULL    "

            ' Blank or whitespace-only filters are skipped, so a call with no arguments returns
            ' the whole edit list; values are trimmed and their single quotes doubled before they
            ' go into the literal.
            If Trim(itcode) <> "" Then
                sSql = sSql & "   AND RECALLEDKITS.IT_CODE='" & Replace(Trim(itcode), "'", "''") & "' "
            End If

            If Trim(batchno) <> "" Then
                sSql = sSql & "   AND RECALLEDKITS.ITC_BATCHNO='" & Replace(Trim(batchno), "'", "''") & "' "
            End If

            oOleDbCommand.CommandText = sSql

            ' dt.Load consumes the reader, and the Using block closes the reader before the
            ' connection is closed.
            Using reader As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader

                dt.Load(reader)

            End Using

            oOleDbConnection.Close()
            Returndt = dt

        Catch ex As Exception
            ' Failures are logged with the class, the method and the request URL and reach the
            ' caller only as Nothing, so callers must test the result for Nothing.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Returndt = Nothing

        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

        Return Returndt

    End Function


#End Region

#Region "Update recall data for selected kits by Materials Dept"

    ''' <summary>
    ''' Applies each item's recall action inside one transaction and returns True only when every
    ''' statement ran; otherwise all changes are rolled back and it returns False.
    ''' </summary>
    Public Function UpdateMarkRecallItems(ByVal _CSSDRecallKitsDto As CSSDRecallKitsDto) As Boolean

        Dim _AppSettings As New AppSettings

        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim oOleDbTrans As OleDb.OleDbTransaction
        Dim oOleDbConnection As New OleDb.OleDbConnection

        Dim sSql As String = ""

        oOleDbConnection.ConnectionString = _AppSettings.GetConnectionString()

        oOleDbConnection.Open()
        oOleDbCommand.Connection = oOleDbConnection

        'Begin a new transaction
        oOleDbTrans = oOleDbConnection.BeginTransaction
        ' With a pending transaction on the connection, OleDb requires the command's Transaction
        ' to be set to it before any statement can execute.
        oOleDbCommand.Transaction = oOleDbTrans

        Try
            ' An empty ItemList commits an empty transaction and returns True.
            For Each Items As CSSDRecallItems In _CSSDRecallKitsDto.ItemList
                ' Clearing the parameters here keeps the ? parameter added for one item in the
                ' default branch from staying attached to the next item's statement.
                oOleDbCommand.Parameters.Clear()

                ' editmode is tested before deletemode, so an item with both flags set to "1" is
                ' handled as an edit. Edit leaves RKC_ACTUSCODE untouched, so the row stays in the
                ' edit list, and it matches every row with this item code and batch whatever its
                ' STN_SLNO.
                If Items.editmode = "1" Then
                    sSql = "Update RECALLEDKITS SET   "
                    sSql = sSql & " RKC_ACTIONTAKEN = '" & Replace(Items.ActionTaken, "'", "''") & "', "
                    sSql = sSql & " RKC_REMARKS = '" & Replace(Items.Remarks, "'", "''") & "' "
                    sSql = sSql & "    Where IT_CODE='" & Replace(Items.Itemcode, "'", "''") & "' "
                    sSql = sSql & "   AND ITC_BATCHNO='" & Replace(Items.Batchno, "'", "''") & "' "
                    oOleDbCommand.CommandText = sSql
                    oOleDbCommand.ExecuteNonQuery()
                ElseIf Items.deletemode = "1" Then
                    sSql = "Update RECALLEDKITS SET   "
                    sSql = sSql & " RKC_ACTIONTAKEN = NULL , "
                    sSql = sSql & " RKC_REMARKS = NULL, "
                    sSql = sSql & " RKC_ACTUSCODE = NULL "
                    sSql = sSql & "    Where IT_CODE='" & Replace(Items.Itemcode, "'", "''") & "' "
                    sSql = sSql & "   AND ITC_BATCHNO='" & Replace(Items.Batchno, "'", "''") & "' "
                    oOleDbCommand.CommandText = sSql
                    oOleDbCommand.ExecuteNonQuery()
                Else

                    ' Unlike the edit and delete branches, this one also matches STN_SLNO, so only
                    ' the single recalled serial row is updated.
                    sSql = "Update RECALLEDKITS SET   "
                    sSql = sSql & " RKC_ACTIONTAKEN = '" & Replace(Items.ActionTaken, "'", "''") & "', "
                    sSql = sSql & " RKC_REMARKS = '" & Replace(Items.Remarks, "'", "''") & "', "
                    ' The action user moves the recall from the pending list to the edit list.
                    sSql = sSql & " RKC_ACTUSCODE = ? "
                    ' OleDb binds ? placeholders by position and ignores the name. A Nothing
                    ' ActUSCode is sent as DBNull, which leaves the row out of the edit list
                    ' because that list requires a non-null RKC_ACTUSCODE.
                    oOleDbCommand.Parameters.AddWithValue("?", If(CObj(Items.ActUSCode), DBNull.Value))
                    sSql = sSql & "    Where IT_CODE='" & Replace(Items.Itemcode, "'", "''") & "' "
                    sSql = sSql & "   AND ITC_BATCHNO='" & Replace(Items.Batchno, "'", "''") & "' "
                    sSql = sSql & "   AND STN_SLNO='" & Replace(Items.Stnslno, "'", "''") & "' "
                    oOleDbCommand.CommandText = sSql
                    oOleDbCommand.ExecuteNonQuery()
                End If

            Next

            'Commit transaction
            oOleDbTrans.Commit()
            oOleDbConnection.Close()

            Return True

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' when error in any opration Transaction will be roll back Start here
            oOleDbTrans.Rollback()
            ' Items whose statements had already run in this call are undone too, so the caller
            ' can resubmit the whole list.
            Return False
            ' when error in any opration Transaction will be roll back End here
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function

#End Region

#End Region


#Region "Recall Item View For Materials"

    ''' <summary>
    ''' Returns pending recalls, meaning those with no action and no action user. Only kits traced
    ''' through a department issue row to an outlet that still holds matching stock are included,
    ''' optionally narrowed by outlet type and recall date.
    ''' </summary>
    Public Function GetRecalledKitsfromCSSD(Optional ByVal sPeriodFilter As String = "", Optional ByVal reqFrom As String = "") As DataTable

        Dim _AppSettings As New AppSettings

        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand

        Dim dt As New DataTable
        Dim Returndt As DataTable

        Dim sSql As String = ""

        Try

            sClinicalUser = _AppSettings.GetClinicalUser()

            oOleDbConnection.ConnectionString = _AppSettings.GetConnectionString()

            oOleDbConnection.Open()

            oOleDbCommand.Connection = oOleDbConnection

            sSql = sSql & "SELECT RECALLEDKITS.IT_CODE, "
            sSql = sSql & "  DEPTISSUEDETL.IMC_OUCODE, "
            sSql = sSql & "  OUTLET.OUC_DESC, "
            sSql = sSql & "  RECALLEDKITS.STN_SLNO, "
            sSql = sSql & "  RECALLEDKITS.ITC_DOCNO, "
            sSql = sSql & "  RECALLEDKITS.ITC_SLNO, "
            sSql = sSql & "  RECALLEDKITS.ITC_DOCTYPE, "
            sSql = sSql & "  meddesc.ITC_DESC, "
            sSql = sSql & "  RECALLEDKITS.ITC_BATCHNO, "
            sSql = sSql & "  RECALLEDKITS.OU_CODE, "
            sSql = sSql & "  RECALLEDKITS.RKC_RECALLREASON, "
            sSql = sSql & "  RKD_RECALLDATE, "
            sSql = sSql & "  RKC_ACTIONTAKEN, "
            sSql = sSql & "  RKC_REMARKS, "
            sSql = sSql & "  TO_CHAR(RECALLEDKITS.STD_ENDTIME,'DD/MM/YYYY')STD_ENDTIME "
            sSql = sSql & "FROM RECALLEDKITS, "
            sSql = sSql & "  DEPTISSUEDETL, "
            sSql = sSql & "  meddesc, "
            sSql = sSql & "  OUTLET "
            ' These two null tests define the pending list; once UpdateMarkRecallItems sets them,
            ' the row leaves this list.
            sSql = sSql & "WHERE RECALLEDKITS.RKC_ACTIONTAKEN IS NULL "
            sSql = sSql & "AND RECALLEDKITS.RKC_ACTUSCODE     IS NULL "
            sSql = sSql & "AND RECALLEDKITS.IT_CODE            =meddesc.IT_CODE(+) "
            ' A recall is matched to its issue row on four keys: batch, document number, document
            ' type and serial. The (+) marks the issue side as optional in the join itself.
            sSql = sSql & "AND RECALLEDKITS.ITC_BATCHNO        =DEPTISSUEDETL.ITC_BATCHNO(+) "
            sSql = sSql & "AND RECALLEDKITS.ITC_DOCNO          =DEPTISSUEDETL.ITC_DOCNO(+) "
            ' The outlet description is outer-joined through the issue row's IMC_OUCODE, so
            ' OUC_DESC comes back null when that code has no OUTLET row.
            sSql = sSql & "AND OUTLET.Ou_CODE(+)               =DEPTISSUEDETL.IMC_OUCODE "
            sSql = sSql & "AND RECALLEDKITS.ITC_DOCTYPE        =DEPTISSUEDETL.ITC_DOCTYPE(+) "
            sSql = sSql & "AND RECALLEDKITS.ITC_SLNO           =DEPTISSUEDETL.ITC_SLNO(+) "
            ' Drops a recall when any issue row with the same four keys has IMC_OUCODE equal to
            ' its own OU_CODE; the count must be exactly zero.
            sSql = sSql & "AND ((SELECT COUNT(DID.ITC_BATCHNO) "
            sSql = sSql & "  FROM DEPTISSUEDETL DID "
            sSql = sSql & "  WHERE DID.IMC_OUCODE=DID.OU_CODE "
            sSql = sSql & "  AND RECALLEDKITS.ITC_BATCHNO  =DID.ITC_BATCHNO "
            sSql = sSql & "  AND RECALLEDKITS.ITC_DOCNO    =DID.ITC_DOCNO "
            sSql = sSql & "  AND RECALLEDKITS.ITC_DOCTYPE  =DID.ITC_DOCTYPE "
            sSql = sSql & "  AND RECALLEDKITS.ITC_SLNO     =DID.ITC_SLNO )=0)"
            ' Requires at least one stock row with the same four keys at the issue row's
            ' IMC_OUCODE, ignoring outlets listed as active type 'C'. This compares against
            ' DEPTISSUEDETL columns, so a recall with no issue row has null keys, counts zero and
            ' is excluded despite the outer join.
            sSql = sSql & "AND ((SELECT COUNT(ITC_BATCHNO) "
            sSql = sSql & "FROM phamedstock "
            sSql = sSql & "WHERE OU_CODE NOT IN "
            sSql = sSql & "  (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
            sSql = sSql & "  ) "
            sSql = sSql & "AND OU_CODE                =DEPTISSUEDETL.IMC_OUCODE "
            sSql = sSql & "AND phamedstock.ITC_BATCHNO=DEPTISSUEDETL.ITC_BATCHNO "
            sSql = sSql & "AND phamedstock.ITC_DOCNO  =DEPTISSUEDETL.ITC_DOCNO "
            sSql = sSql & "AND phamedstock.ITC_DOCTYPE=DEPTISSUEDETL.ITC_DOCTYPE "
            sSql = sSql & "AND phamedstock.ITC_SLNO   =DEPTISSUEDETL.ITC_SLNO )<>0)"

            ' reqFrom "TH" keeps active type 'T' outlets and "NS" keeps active type 'N' outlets.
            ' Any other value, including empty, adds no outlet filter, and the Trim means " TH "
            ' still matches.
            If reqFrom <> "" And Trim(reqFrom) = "TH" Then
                sSql = sSql & "  AND DEPTISSUEDETL.IMC_OUCODE IN (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'T' AND OUC_STATUS = 'Y' ) "
            ElseIf reqFrom <> "" And Trim(reqFrom) = "NS" Then
                sSql = sSql & " AND DEPTISSUEDETL.IMC_OUCODE IN (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'N' AND OUC_STATUS = 'Y' )    "
            End If


            ' strFilter starts empty, so the date clause is always built, but it is appended only
            ' when sPeriodFilter is non-empty. sPeriodFilter is raw SQL placed after the column;
            ' for example "= TRUNC(SYSDATE)" gives " AND TRUNC(RKD_RECALLDATE) = TRUNC(SYSDATE)".
            Dim strFilter As String = ""
            If strFilter.Trim.Length = 0 Then
                strFilter = " AND TRUNC(RKD_RECALLDATE) " & sPeriodFilter.Trim
            End If

            If sPeriodFilter <> "" Then
                sSql = sSql & strFilter
            End If

            oOleDbCommand.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader

                dt.Load(reader)

            End Using

            oOleDbConnection.Close()
            Returndt = dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Returndt = Nothing

        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

        Return Returndt

    End Function

#End Region

#End Region

#Region "StockConsumption"

#Region "Method For Getting All Medicine Details"

#Region "Get Medicine List"

    ''' <summary>
    ''' Searches items held in stock at an outlet for the consumption screen and returns at most 50
    ''' rows, one per item, numbered and ordered by description.
    ''' </summary>
    Public Function StockConsumGetMedList(ByVal sword As String, ByVal OutletCode As String, Optional ByVal mc_code As String = "", Optional ByVal mode As String = "") As DataTable


        Dim _AppSettings As New AppSettings

        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim strFilter As String = ""

        Try
            oOleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            oOleDbConnection.Open()

            sClinicalUser = _AppSettings.GetClinicalUser()

            oOleDbCommand.Connection = oOleDbConnection

            sSql &= "  SELECT * FROM (SELECT DISTINCT "
            sSql &= "         (MEDDESC.IT_CODE), "
            ' PARTITION BY 1 numbers all rows in one sequence. The numbering is computed after the
            ' GROUP BY, so each item gets one LBLSLNO.
            sSql &= "         ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC) LBLSLNO, "
            sSql &= "         MEDDESC.ITC_ALIAS, "
            sSql &= "         MEDDESC.IT_CODE MEDCODE, "
            sSql &= "         INITCAP(MEDDESC.ITC_DESC) MEDDESC, "
            ' A null consumable flag is reported as 'Y'.
            sSql &= "         NVL(MEDDESC.ITC_CONSUMABLE,'Y') CONSUMABLE, "
            sSql &= "         MEDDESC.MC_CODE, "
            sSql &= "         INITCAP (MEDCATEGORY.MCC_DESC) MCC_DESC, "
            sSql &= "         MEDCATEGORY.MC_CODE MC_CODE1 "
            sSql &= "    FROM MEDDESC, PHAMEDSTOCK, MEDCATEGORY "

            ' The join to PHAMEDSTOCK keeps only items with a stock row; an item with several
            ' batches gives several rows, which the GROUP BY collapses into one.
            sSql &= "   WHERE     PHAMEDSTOCK.IT_CODE = MEDDESC.IT_CODE "
            sSql &= "         AND MEDDESC.ITC_STATUS = 'Y' "
            ' ITC_CSSDITEM <> 'Y' is not true for NULL, so items whose flag is null are excluded
            ' along with 'Y' items.
            sSql &= "         AND NVL(MEDDESC.ITC_BLOCK,'N') = 'N'  and MEDDESC.ITC_CSSDITEM <>'Y'  "

            sSql &= "         AND PHAMEDSTOCK.OU_CODE = '" & Replace(OutletCode, "'", "''") & "' "
            ' In central-hospital setups stock is also limited to the session's HOCODE; CStr turns
            ' a missing session value into an empty string.
            If GetHospitalSettings().CentralHospital Then
                sSql &= " AND PHAMEDSTOCK.PHC_MHCODE= '" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "'"
            End If
            If mc_code <> "" Then
                sSql &= "         AND MEDDESC.MC_CODE = '" & Replace(mc_code, "'", "''") & "' "
            End If

            ' Mode "AL" searches the alias and any other mode searches the description. Both sides
            ' are uppercased, so sword "para" becomes LIKE '%PARA%'. An empty sword adds no filter
            ' and lists every qualifying item up to the cap.
            If sword <> "" Then
                If mode = "AL" Then
                    sSql &= " AND UPPER(MEDDESC.ITC_ALIAS) LIKE '%" & Replace(sword.ToUpper, "'", "''") & "%'"
                Else
                    sSql &= " AND UPPER(MEDDESC.ITC_DESC) LIKE '%" & Replace(sword.ToUpper, "'", "''") & "%'"
                End If
            End If

            sSql &= "         AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "

            sSql &= "GROUP BY MEDDESC.ITC_ALIAS, "
            sSql &= "         MEDDESC.IT_CODE, "
            sSql &= "         MEDDESC.ITC_DESC, "
            sSql &= "         MEDDESC.MC_CODE, "
            sSql &= "         MEDCATEGORY.MCC_DESC , MEDCATEGORY.MC_CODE,MEDDESC.ITC_CONSUMABLE  "
            ' ROWNUM is applied outside the ordered subquery, so the cap keeps the first 50 items
            ' by description rather than 50 arbitrary rows.
            sSql &= "ORDER BY MEDDESC ) WHERE ROWNUM <= 50 "

            oOleDbCommand.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader
                dt.Load(reader)
            End Using

            oOleDbConnection.Close()

            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures are logged and returned as Nothing, not as an empty table.
            Return Nothing

        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try

    End Function

#End Region


#Region " Get Batchno for The Item "

    ''' <summary>
    ''' With an empty mode, returns the unexpired stock batches of one item at an outlet along with
    ''' item, category and tax details; any other mode returns only the item's master data.
    ''' </summary>
    Public Function GetBatchList(ByVal ItemCode As String, ByVal OutletCode As String, Optional ByVal mode As String = "") As DataTable

        Dim _AppSettings As New AppSettings
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand

        Dim dt As New DataTable
        Dim Returndt As DataTable
        Dim sSql As String = ""
        Dim strFilter As String = ""

        Try

            oOleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            oOleDbConnection.Open()

            sClinicalUser = _AppSettings.GetClinicalUser()

            oOleDbCommand.Connection = oOleDbConnection

            If mode = "" Then
                sSql &= "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY Itc_Batchno) lblSlNo, "
                sSql &= "       Phamedstock.Itc_Docno, "
                sSql &= "       Phamedstock.Itc_Doctype, "
                sSql &= "       Phamedstock.Itc_Slno, "
                sSql &= "       Phamedstock.Su_Code, "
                sSql &= "    to_char(Itd_Expdate,'dd/MM/yyyy') Itd_Expdate ,"
                ' Quantities and rates are rounded to two decimals in SQL, so callers receive the
                ' rounded values, not the stored ones.
                sSql &= "     round(Phamedstock.Itn_Qty,2)Itn_Qty , "
                sSql &= "       round( Phamedstock.Itn_Loose,2) Itn_loose, "
                sSql &= "       Phamedstock.Itc_Purtype, "
                sSql &= "      round( Phamedstock.Itn_Prate, 2 ) Itn_Prate, "
                sSql &= "      round( Phamedstock.Itn_Mrp, 2) Itn_Mrp , "
                sSql &= "       Phamedstock.Itn_Strip, "
                sSql &= "       Phamedstock.Itn_Pack, "
                sSql &= "       Phamedstock.Tx_Code, "
                sSql &= "       Phamedstock.Itn_Originalmrp, "
                sSql &= "       Phamedstock.Itc_Mrptype, "
                sSql &= "       Phamedstock.Itc_Batchno Batch, phamedstock.itc_purtype , to_char( phamedstock.itd_docdt,'dd/mm/yyyy') itd_docdt ,  "
                sSql &= "       INITCAP (medcategory.mcc_desc) mcc_desc,  initcap(meddesc.itc_desc) itc_desc ,     "
                sSql &= "    MEDDESC.ITC_BREAKABLE,"
                sSql &= " meddesc.ITN_BREAKQTY , "

                sSql &= " medcategory.mc_code ,meddesc.it_code  , round(meddesc.itn_mrp,2) medMrp,  round(meddesc.ITN_LPRATE,2)medprate ,   "
                sSql &= " meddesc.itc_mrptype medmrptype , meddesc.ITC_PURTYPE medpurtype , meddesc.itn_strip meditnstrip , meddesc.itn_pack meditnpack ,  meddesc.itn_qty meditnqty  "
                sSql &= ", TAX.TXN_SALPER ,  medcategory.mcc_batchrqd , meddesc.tx_code  MedtxCode  "
                sSql &= "  FROM Phamedstock, meddesc, medcategory   , tax "
                sSql &= " WHERE     Phamedstock.It_Code = '" & Replace(ItemCode, "'", "''") & "' "
                sSql &= "       AND Phamedstock.Ou_Code = '" & Replace(OutletCode, "'", "''") & "' "
                sSql &= "       AND meddesc.it_code = phamedstock.it_code "
                sSql &= "       AND medcategory.mc_code = meddesc.mc_code "
                ' The comparison is strict, so a batch expiring today is excluded.
                sSql &= " AND TRUNC (Itd_Expdate) > TRUNC (SYSDATE) "
                ' Category and tax are inner-joined, so an item whose category or tax code has no
                ' matching row returns no batches.
                sSql &= " and  phamedstock.tx_code  = tax.tx_code"
                ' GetOutletSettings opens a second connection while this one is open. When the
                ' outlet's flag is on, a batch is kept if either quantity is positive, with nulls
                ' counted as zero: qty 0 and loose 3 is kept, qty null and loose 0 is dropped.
                If GetOutletSettings.ZeroStock Then
                    sSql &= " AND ( NVL(PHAMEDSTOCK.ITN_QTY,0) > 0 OR NVL(PHAMEDSTOCK.ITN_LOOSE,0) > 0 )  "
                End If
            Else
                ' This master-data query uses no outlet, stock or expiry filter and returns one
                ' row for the item code when its category and tax rows exist.
                sSql = "SELECT INITCAP (medcategory.mcc_desc) mcc_desc, "
                sSql &= "       INITCAP (meddesc.itc_desc) itc_desc, "
                sSql &= "       MEDDESC.ITC_BREAKABLE, "
                sSql &= "       meddesc.ITN_BREAKQTY, "
                sSql &= "       medcategory.mc_code, "
                sSql &= "       meddesc.it_code, "
                sSql &= "       ROUND (meddesc.itn_mrp, 2) medMrp, "
                sSql &= "       ROUND (meddesc.ITN_LPRATE, 2) medprate, "
                sSql &= "       meddesc.itc_mrptype medmrptype, "
                sSql &= "       meddesc.ITC_PURTYPE medpurtype, "
                sSql &= "       meddesc.itn_strip meditnstrip, "
                sSql &= "       meddesc.itn_pack meditnpack, "
                sSql &= "       meddesc.itn_qty meditnqty, "
                sSql &= "       TAX.TXN_SALPER, "
                sSql &= "       medcategory.mcc_batchrqd, "
                sSql &= "       meddesc.tx_code MedtxCode "
                sSql &= "  FROM meddesc, medcategory, tax "
                sSql &= " WHERE     meddesc.It_Code = '" & Replace(ItemCode, "'", "''") & "' "
                sSql &= "       AND medcategory.mc_code = meddesc.mc_code "
                sSql &= "       AND meddesc.tx_code = tax.tx_code "

            End If
            oOleDbCommand.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader
                dt.Load(reader)
            End Using

            oOleDbConnection.Close()
            Returndt = dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Returndt = Nothing

        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
        ' Returndt is Nothing when the query failed and an empty table when no batch matched.
        Return Returndt
    End Function

#End Region
#Region "Get the Outlet Level Settings "


    ''' <summary>
    ''' Reads the current session outlet's code, name and zero-stock flag into a
    ''' CSSDOutletSettingsDto.
    ''' </summary>
    Public Function GetOutletSettings() As CSSDOutletSettingsDto

        Dim _AppSettings As New AppSettings
        Dim Returndto As CSSDOutletSettingsDto
        Dim oOleDbConnection As New OleDb.OleDbConnection
        Dim oOleDbCommand As New OleDb.OleDbCommand
        Dim sSql As String = ""

        ' The DTO is created before the query, so an outlet with no matching row yields a DTO with
        ' its initial values, not Nothing.
        Returndto = New CSSDOutletSettingsDto


        Try

            oOleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' The outlet code comes from Session("OutletCode"), so a request with no outlet in
            ' session fails here and the method returns Nothing. NVL reports a missing zero-stock
            ' flag as 'N'.
            sSql = " SELECT OU_CODE,OUC_DESC,NVL(OUC_ZEROSTOCKITEM,'N') ZEROSTOCKITEM FROM OUTLET " + _
                   "WHERE OU_CODE ='" & Replace(HttpContext.Current.Session("OutletCode").ToString.Trim, "'", "''") & "'  "

            ' In central-hospital setups the outlet must also belong to the session's HOCODE.
            If GetHospitalSettings().CentralHospital Then
                sSql = sSql + " AND OUC_MHCODE='" & Replace(HttpContext.Current.Session("HOCODE").ToString.Trim, "'", "''") & "' "
            End If

            oOleDbCommand.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = oOleDbCommand.ExecuteReader

                ' If more than one row matches, the values of the last row read are the ones kept.
                While reader.Read

                    If Not reader.IsDBNull(0) Then Returndto.OutletCode = reader.GetValue(0)
                    If Not reader.IsDBNull(1) Then Returndto.OutletName = reader.GetValue(1)
                    ' Only an exact "Y" turns ZeroStock on; any other value, including the NVL
                    ' default 'N', leaves it False.
                    If Not reader.IsDBNull(2) Then Returndto.ZeroStock = IIf(reader.GetString(2) = "Y", True, False)

                End While

            End Using

            oOleDbConnection.Close()

            Return Returndto

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures return Nothing, so callers that read a property straight off the result get
            ' an exception rather than a default.
            Return Nothing

        Finally

            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()

        End Try

    End Function


#End Region

#End Region

#End Region

End Class
