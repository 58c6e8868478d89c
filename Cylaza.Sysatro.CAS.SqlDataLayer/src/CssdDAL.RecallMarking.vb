' Supports a recall workflow for sterilised kits, working over Oracle SQL through OleDb with
' positional "?" parameters. GetRecallItems finds issued stock for a batch, and SaveRecallKits
' writes the chosen lines into RECALLEDKITS. GetRecallItemsforMarking lists recalls whose action
' columns are still null, and SaveMarkRecallItems fills those columns in. Once filled, a row moves
' to GetRecallItemMarkingView, which lists actioned recalls by recall date. Every method opens and
' disposes its own connection from AppSettings; readers return a DataTable, or Nothing after
' logging an error, and writers return a Boolean.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core.SecurityManager

Partial Public Class CssdDAL
#Region "Recall"
    ''' <summary>
    ''' Finds department-issue lines for one batch that came from an active type 'C' outlet and
    ''' whose batch never appears in DEPTCONSUMPTIONDETL, with the sterilisation expiry date and a
    ''' stock count. The optional document number, type and serial number narrow the result only
    ''' when they are not empty.
    ''' </summary>
    Public Function GetRecallItems(Optional ByVal batchno As String = "", _
                                  Optional ByVal ITC_DOCNO As String = "", _
                                  Optional ByVal ITC_DOCTYPE As String = "", _
                                  Optional ByVal ITC_SLNO As String = "") As DataTable
        Dim clsStr As New AppSettings
        Dim OleDbCon As New OleDbConnection
        Dim OleDbCmd As New OleDbCommand
        Dim dtModules As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = clsStr.GetClinicalUser

            OleDbCon.ConnectionString = clsStr.GetConnectionString()
            OleDbCon.Open()
            OleDbCmd.Connection = OleDbCon


            ' The query uses comma joins, so the join conditions are added to the WHERE clause
            ' further down; (+) marks the Oracle outer-join side.
            sSql += "SELECT DEPTISSUEDETL.IT_CODE, "
            sSql += "  DEPTISSUEDETL.IMC_OUCODE, "
            sSql += "  OUTLET.OUC_DESC,"
            sSql += "  DEPTISSUEDETL.ITC_BATCHNO, "
            sSql += "  meddesc.ITC_DESC, "
            sSql += "  TO_CHAR(CSSDSTERILIZATIONMAST.STD_EXPIRYDATE,'DD/MM/YYYY')STD_EXPIRYDATE, "
            ' countOTH counts phamedstock rows for the same batch and document line, held in the
            ' receiving outlet IMC_OUCODE, but only when that outlet is not an active type 'C'
            ' outlet; otherwise it is 0.
            sSql += "  (SELECT COUNT(ITC_BATCHNO) "
            sSql += "  FROM phamedstock "
            sSql += "  WHERE OU_CODE NOT IN "
            sSql += "    (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
            sSql += "    ) "
            sSql += "     AND OU_CODE=DEPTISSUEDETL.IMC_OUCODE"
            sSql += "  AND phamedstock.ITC_BATCHNO=DEPTISSUEDETL.ITC_BATCHNO "
            sSql += "  AND phamedstock.ITC_DOCNO=DEPTISSUEDETL.ITC_DOCNO "
            sSql += "  AND phamedstock.ITC_DOCTYPE=DEPTISSUEDETL.ITC_DOCTYPE "
            sSql += "  AND phamedstock.ITC_SLNO=DEPTISSUEDETL.ITC_SLNO "
            sSql += "  )""countOTH"", "
            sSql += "  CSSDSTERILIZATIONMAST.STN_SLNO "
            sSql += "FROM DEPTISSUEDETL, "
            sSql += "  CSSDSTERILIZATIONMAST, "
            sSql += "  CSSDSTERILIZATIONDETL, "
            sSql += "  meddesc,OUTLET "
            sSql += "WHERE DEPTISSUEDETL.IT_CODE                =meddesc.IT_CODE(+) "

            ' The batch filter is always added, so an empty batchno binds "" and is still compared
            ' against ITC_BATCHNO.
            sSql += "AND DEPTISSUEDETL.ITC_BATCHNO= ? "
            ' OleDb binds "?" by position, so each value is added straight after its placeholder
            ' text to keep the parameter order equal to the SQL order.
            OleDbCmd.Parameters.AddWithValue("?", Trim(batchno))
            ' Each optional filter adds its text and its parameter together, or neither, so
            ' skipping one never shifts the later parameters.
            If (ITC_DOCNO <> "") Then
                sSql += "AND DEPTISSUEDETL.ITC_DOCNO= ? "
                OleDbCmd.Parameters.AddWithValue("?", Trim(ITC_DOCNO))
            End If
            If (ITC_DOCTYPE <> "") Then
                sSql += "AND DEPTISSUEDETL.ITC_DOCTYPE= ? "
                OleDbCmd.Parameters.AddWithValue("?", Trim(ITC_DOCTYPE))
            End If
            If (ITC_SLNO <> "") Then
                sSql += "AND DEPTISSUEDETL.ITC_SLNO= ? "
                OleDbCmd.Parameters.AddWithValue("?", Trim(ITC_SLNO))
            End If

            ' Both sides are trimmed, so batch numbers that differ only in leading or trailing
            ' spaces still match the sterilisation detail.
            sSql += "AND(trim(CSSDSTERILIZATIONDETL.PMC_BATCHNO)=trim(DEPTISSUEDETL.ITC_BATCHNO)) "
            sSql += "AND CSSDSTERILIZATIONMAST.STN_SLNO         =CSSDSTERILIZATIONDETL.STN_SLNO "
            ' The issuing outlet must be an active type 'C' outlet, the same set the countOTH
            ' subquery leaves out.
            sSql += "AND DEPTISSUEDETL.OU_CODE                 IN "
            sSql += "  (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
            sSql += "  ) "
            ' Batches already recorded in DEPTCONSUMPTIONDETL are left out altogether.
            sSql += "AND DEPTISSUEDETL.ITC_BATCHNO NOT IN "
            sSql += "(SELECT ITC_BATCHNO FROM DEPTCONSUMPTIONDETL "
            sSql += ")"

            ' OUTLET is outer-joined on the receiving outlet, so lines whose IMC_OUCODE has no
            ' OUTLET row are kept with an empty OUC_DESC.
            sSql += "    AND DEPTISSUEDETL.IMC_OUCODE=OUTLET.OU_CODE(+)"
            sSql += "ORDER BY ITC_DESC"
            OleDbCmd.CommandText = sSql
            ' DataTable.Load reads every row before the reader is disposed, so the table stays
            ' usable after the connection closes.
            Using dr As OleDbDataReader = OleDbCmd.ExecuteReader
                dtModules.Load(dr)
            End Using
            OleDbCon.Close()
            Return dtModules
        Catch ex As Exception
            ' Any failure is logged with the method name and the current request's raw URL, and
            ' the caller gets Nothing rather than an empty table.
            clsStr.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCmd.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the description and code of each CANCELREASON row with type 'D' and status 'Y'; it
    ''' returns Nothing if the read fails.
    ''' </summary>
    Public Function GetRemarksFromMaster() As DataTable
        Dim clsStr As New AppSettings
        Dim OleDbCon As New OleDbConnection
        Dim OleDbCmd As New OleDbCommand
        Dim dtModules As New DataTable
        Dim sSql As String = ""
        Try
            sClinicalUser = clsStr.GetClinicalUser

            OleDbCon.ConnectionString = clsStr.GetConnectionString()
            OleDbCon.Open()
            OleDbCmd.Connection = OleDbCon

            sSql += "SELECT RSC_DESC, RS_CODE FROM CANCELREASON  WHERE RSC_TYPE='D' AND RSC_STATUS='Y'"
            OleDbCmd.CommandText = sSql
            Using dr As OleDbDataReader = OleDbCmd.ExecuteReader
                dtModules.Load(dr)
            End Using
            OleDbCon.Close()
            Return dtModules
        Catch ex As Exception
            clsStr.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCmd.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one RECALLEDKITS row for each item in the DTO inside a single transaction, so either
    ''' all items are saved or none. An empty ItemList commits nothing and returns True.
    ''' </summary>
    Public Function SaveRecallKits(ByVal _CSSDRecallKitsDto As CSSDRecallKitsDto) As Boolean
        Dim clsStr As New AppSettings
        Dim OleDbCon As New OleDbConnection
        Dim OleDbCmd As New OleDbCommand
        Dim Trans As OleDbTransaction
        Dim sSql As String = ""
        ' The connection and transaction are opened before the Try, so a failure to connect
        ' reaches the caller as an exception rather than a False result.
        OleDbCon.ConnectionString = clsStr.GetConnectionString()
        OleDbCon.Open()
        OleDbCmd.Connection = OleDbCon
        Trans = OleDbCon.BeginTransaction()
        OleDbCmd.Transaction = Trans
        Try
            For Each _CSSDRecallItems As CSSDRecallItems In _CSSDRecallKitsDto.ItemList

                ' The command object is reused for every item, so the parameters of the previous
                ' item are cleared and the SQL is rebuilt from scratch.
                OleDbCmd.Parameters.Clear()
                sSql = "insert into RECALLEDKITS(IT_CODE,ITC_BATCHNO,OU_CODE,STN_SLNO,STD_ENDTIME,RKC_RECALLREASON,ITC_DOCNO,ITC_DOCTYPE,ITC_SLNO,RKD_RECALLDATE) values("
                sSql = sSql & "?, "
                ' If(CObj(x), DBNull.Value) sends DBNull whenever the property is Nothing, so a
                ' missing value is stored as NULL.
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.Itemcode), DBNull.Value))
                sSql = sSql & "?, "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.Batchno), DBNull.Value))

                ' OU_CODE is always written as NULL here, whatever outlet the item came from.
                sSql = sSql & "NULL, "

                sSql = sSql & "?, "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.Stnslno), DBNull.Value))

                ' With no end time, a NULL literal is written and no parameter is added, so the
                ' placeholders and parameters stay in step.
                If Not IsNothing(_CSSDRecallItems.Stnendtime) Then
                    sSql = sSql & "             TO_DATE(?,'dd/MM/yyyy'),  "
                    ' The end time is sent as a dd/MM/yyyy string and parsed back by TO_DATE, so
                    ' only the date part is stored; for example 14:30 on 05/03 is saved as
                    ' midnight on 05/03.
                    OleDbCmd.Parameters.AddWithValue("?", If(CObj(New ClassDbFunctions().GetDateString(_CSSDRecallItems.Stnendtime, "dd/MM/yyyy")), DBNull.Value))

                Else
                    sSql = sSql & " NULL,"
                End If

                sSql = sSql & "?, "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.RecallReason), DBNull.Value))
                sSql = sSql & "?, "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.ITC_DOCNO), DBNull.Value))
                sSql = sSql & "?, "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.ITC_DOCTYPE), DBNull.Value))
                sSql = sSql & "?, "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.ITC_SLNO), DBNull.Value))
                ' The recall date comes from the database server clock through sysdate, not from
                ' the web server.
                sSql = sSql & " sysdate)"
                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()

            Next
            ' The commit runs only after every insert has succeeded.
            Trans.Commit()
            OleDbCon.Close()
            Return True
        Catch ex As Exception
            clsStr.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure on any item rolls back the rows already inserted in this call, so a
            ' partial list is never left behind.
            Trans.Rollback()
            Return False
        Finally
            OleDbCmd.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists recalled kits that have no action recorded yet, with stock counts per document line.
    ''' Which query is used depends on the direct-issue-marking flags of the session's outlet.
    ''' </summary>
    Public Function GetRecallItemsforMarking() As DataTable
        Dim clsStr As New AppSettings
        Dim OleDbCon As New OleDbConnection
        Dim OleDbCmd As New OleDbCommand
        Dim dtModules As New DataTable
        Dim sSql As String = ""
        Dim PHC_DIRECTDEPTISSUEMARK As String = ""
        Dim OUC_DIRECTDEPTISSUEMARK As String = ""
        Try
            sClinicalUser = clsStr.GetClinicalUser

            OleDbCon.ConnectionString = clsStr.GetConnectionString()
            OleDbCon.Open()
            OleDbCmd.Connection = OleDbCon
            ' NVL makes a null flag read as 'N'. If there is no PHAPARAM row, ExecuteScalar
            ' returns Nothing, which never equals "Y".
            OleDbCmd.CommandText = "  select NVL(PHC_DIRECTDEPTISSUEMARK,'N') from PHAPARAM Where OU_CODE=? "
            ' A missing OutletCode session value throws here, which lands in the catch and returns
            ' Nothing.
            OleDbCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("OutletCode").ToString().Trim())
            PHC_DIRECTDEPTISSUEMARK = OleDbCmd.ExecuteScalar
            OleDbCmd.CommandText = "  select NVL(OUC_DIRECTDEPTISSUEMARK,'N') from OUTLET Where OU_CODE=? "
            ' The outlet code parameter added above is still on the command, so this second query
            ' reuses the same OU_CODE value.
            OUC_DIRECTDEPTISSUEMARK = OleDbCmd.ExecuteScalar
            ' Parameters are cleared because both list queries that follow are built with no
            ' placeholders.
            OleDbCmd.Parameters.Clear()
            ' When either the pharmacy parameter or the outlet flag is 'Y', the list covers all
            ' unactioned recalls without checking for a marked department issue.
            If (PHC_DIRECTDEPTISSUEMARK = "Y") Then
1:                  sSql += "SELECT IT_CODE, "
                sSql += "  STN_SLNO, "
                sSql += "  ITC_DESC, "
                sSql += "  ITC_BATCHNO, "
                sSql += "  OU_CODE, "
                sSql += "  OUC_DESC, "
                sSql += "  RKC_RECALLREASON, "
                sSql += "  STD_ENDTIME,countOTH,CSSDcount, "
                sSql += "  CASE "
                ' Total is countOTH alone when both counts are equal, and their sum otherwise:
                ' CSSDcount 2 and countOTH 2 give 2, while CSSDcount 3 and countOTH 1 give 4.
                sSql += "    WHEN CSSDcount=countOTH "
                sSql += "    THEN 0        +countOTH "
                sSql += "    ELSE CSSDcount+countOTH "
                sSql += "  END Total "
                sSql += "   FROM "
                sSql += "  (SELECT RECALLEDKITS.IT_CODE, "
                sSql += "    RECALLEDKITS.STN_SLNO, "
                sSql += "    meddesc.ITC_DESC, "
                sSql += "    RECALLEDKITS.ITC_BATCHNO, "
                sSql += "    RECALLEDKITS.OU_CODE, "
                sSql += "    OUTLET.OUC_DESC, "
                sSql += "    RECALLEDKITS.RKC_RECALLREASON, "
                sSql += "    TO_CHAR(STD_ENDTIME,'DD/MM/YYYY')STD_ENDTIME, "
                ' CSSDcount counts every phamedstock row for the same batch and document line held
                ' in an active type 'C' outlet, whatever its quantity.
                sSql += "    (SELECT COUNT(ITC_BATCHNO) "
                sSql += "    FROM phamedstock "
                sSql += "    WHERE OU_CODE IN "
                sSql += "      (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
                sSql += "      ) "
                sSql += "    AND phamedstock.ITC_BATCHNO=RECALLEDKITS.ITC_BATCHNO "
                sSql += "    AND phamedstock.ITC_DOCNO  =RECALLEDKITS.ITC_DOCNO "
                sSql += "    AND phamedstock.ITC_DOCTYPE=RECALLEDKITS.ITC_DOCTYPE "
                sSql += "    AND phamedstock.ITC_SLNO   =RECALLEDKITS.ITC_SLNO "
                sSql += "    ) CSSDcount, "
                ' countOTH counts matching phamedstock rows held outside those outlets, and only
                ' those with a quantity of zero or less.
                sSql += "    (SELECT COUNT(ITC_BATCHNO) "
                sSql += "    FROM phamedstock "
                sSql += "    WHERE OU_CODE NOT IN "
                sSql += "      (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
                sSql += "      ) "
                sSql += "    AND phamedstock.ITC_BATCHNO=RECALLEDKITS.ITC_BATCHNO "
                sSql += "    AND phamedstock.ITC_DOCNO  =RECALLEDKITS.ITC_DOCNO "
                sSql += "    AND phamedstock.ITC_DOCTYPE=RECALLEDKITS.ITC_DOCTYPE "
                sSql += "    AND phamedstock.ITC_SLNO   =RECALLEDKITS.ITC_SLNO "
                sSql += "    AND phamedstock.itn_qty <= 0 "
                sSql += "    )countOTH "
                sSql += "  FROM RECALLEDKITS, "
                sSql += "    meddesc, "
                sSql += "    OUTLET "
                sSql += "  WHERE RECALLEDKITS.IT_CODE        =meddesc.IT_CODE(+) "
                ' Both action columns must still be null. SaveMarkRecallItems fills them, which
                ' removes the row from this list.
                sSql += "  AND RECALLEDKITS.RKC_ACTIONTAKEN IS NULL "
                sSql += "  AND RECALLEDKITS.RKC_ACTUSCODE   IS NULL "
                sSql += "  AND RECALLEDKITS.OU_CODE          =OUTLET.OU_CODE(+) "
                sSql += "  )"

            ElseIf (OUC_DIRECTDEPTISSUEMARK = "Y") Then
                ' GoTo 1 jumps to the labelled first line of the query above, so the outlet flag
                ' produces the same query as the pharmacy flag.
                GoTo 1

            Else

                ' With neither flag set, the query is the same as above plus a join to
                ' DEPTISSUEDETL.
                sSql += "SELECT IT_CODE, "
                sSql += "  STN_SLNO, "
                sSql += "  ITC_DESC, "
                sSql += "  ITC_BATCHNO, "
                sSql += "  OU_CODE, "
                sSql += "  OUC_DESC, "
                sSql += "  RKC_RECALLREASON, "
                sSql += "  STD_ENDTIME,countOTH,CSSDcount, "
                sSql += "  CASE "
                sSql += "    WHEN CSSDcount=countOTH "
                sSql += "    THEN 0        +countOTH "
                sSql += "    ELSE CSSDcount+countOTH "
                sSql += "  END Total "
                sSql += "     FROM "
                sSql += "  (SELECT RECALLEDKITS.IT_CODE, "
                sSql += "    RECALLEDKITS.STN_SLNO, "
                sSql += "    meddesc.ITC_DESC, "
                sSql += "    RECALLEDKITS.ITC_BATCHNO, "
                sSql += "    RECALLEDKITS.OU_CODE, "
                sSql += "    OUTLET.OUC_DESC, "
                sSql += "    RECALLEDKITS.RKC_RECALLREASON, "
                sSql += "    TO_CHAR(STD_ENDTIME,'DD/MM/YYYY')STD_ENDTIME, "
                sSql += "    (SELECT COUNT(ITC_BATCHNO) "
                sSql += "    FROM phamedstock "
                sSql += "    WHERE OU_CODE IN "
                sSql += "      (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
                sSql += "      ) "
                sSql += "    AND phamedstock.ITC_BATCHNO=RECALLEDKITS.ITC_BATCHNO "
                sSql += "    AND phamedstock.ITC_DOCNO  =RECALLEDKITS.ITC_DOCNO "
                sSql += "    AND phamedstock.ITC_DOCTYPE=RECALLEDKITS.ITC_DOCTYPE "
                sSql += "    AND phamedstock.ITC_SLNO   =RECALLEDKITS.ITC_SLNO "
                sSql += "    ) CSSDcount, "
                sSql += "    (SELECT COUNT(ITC_BATCHNO) "
                sSql += "    FROM phamedstock "
                sSql += "    WHERE OU_CODE NOT IN "
                sSql += "      (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
                sSql += "      ) "
                sSql += "    AND phamedstock.ITC_BATCHNO=RECALLEDKITS.ITC_BATCHNO "
                sSql += "    AND phamedstock.ITC_DOCNO  =RECALLEDKITS.ITC_DOCNO "
                sSql += "    AND phamedstock.ITC_DOCTYPE=RECALLEDKITS.ITC_DOCTYPE "
                sSql += "    AND phamedstock.ITC_SLNO   =RECALLEDKITS.ITC_SLNO "
                sSql += "    AND phamedstock.itn_qty <= 0 "
                sSql += "    )countOTH "
                sSql += "  FROM RECALLEDKITS, "
                sSql += "    meddesc, "
                sSql += "    OUTLET, "
                sSql += "    DEPTISSUEDETL "
                sSql += "  WHERE RECALLEDKITS.IT_CODE        =meddesc.IT_CODE(+) "
                sSql += "  AND RECALLEDKITS.RKC_ACTIONTAKEN IS NULL "
                sSql += "  AND RECALLEDKITS.RKC_ACTUSCODE   IS NULL "
                sSql += "  AND RECALLEDKITS.OU_CODE          =OUTLET.OU_CODE(+) "
                ' IDC_MARK and the OU_CODE IN filter carry no (+), so a row is kept only when a
                ' matching issue line exists that is marked 'Y' and was issued from an active type
                ' 'C' outlet.
                sSql += "  AND DEPTISSUEDETL.IDC_MARK        ='Y' "
                sSql += "  AND DEPTISSUEDETL.ITC_BATCHNO(+)  =RECALLEDKITS.ITC_BATCHNO "
                sSql += "  AND DEPTISSUEDETL.ITC_DOCNO(+)    =RECALLEDKITS.ITC_DOCNO "
                sSql += "  AND DEPTISSUEDETL.ITC_DOCTYPE(+)  =RECALLEDKITS.ITC_DOCTYPE "
                sSql += "  AND DEPTISSUEDETL.ITC_SLNO(+)     =RECALLEDKITS.ITC_SLNO "
                sSql += "  AND DEPTISSUEDETL.IT_CODE(+)      =RECALLEDKITS.IT_CODE "
                sSql += "  AND DEPTISSUEDETL.OU_CODE        IN "
                sSql += "    (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
                sSql += "    ) "
                sSql += "  )"

            End If

            OleDbCmd.CommandText = sSql
            Using dr As OleDbDataReader = OleDbCmd.ExecuteReader
                dtModules.Load(dr)
            End Using
            OleDbCon.Close()
            Return dtModules
        Catch ex As Exception
            ' This method logs a fixed message with no exception object, unlike the other methods
            ' here.
            clsStr.SaveTextToFile("CSSD Get Recall Items - Save Error : " & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            OleDbCmd.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records the action taken, remarks and ActUSCode on recall rows, item by item, in one
    ''' transaction that is rolled back as a whole on any error.
    ''' </summary>
    Public Function SaveMarkRecallItems(ByVal _CSSDRecallKitsDto As CSSDRecallKitsDto) As Boolean
        Dim clsStr As New AppSettings
        Dim OleDbCon As New OleDbConnection
        Dim OleDbCmd As New OleDbCommand
        Dim Trans As OleDbTransaction
        Dim sSql As String = ""
        OleDbCon.ConnectionString = clsStr.GetConnectionString()
        OleDbCon.Open()
        OleDbCmd.Connection = OleDbCon
        Trans = OleDbCon.BeginTransaction()
        OleDbCmd.Transaction = Trans
        Try
            ' An empty ItemList commits nothing and returns True.
            For Each _CSSDRecallItems As CSSDRecallItems In _CSSDRecallKitsDto.ItemList

                OleDbCmd.Parameters.Clear()
                sSql = "Update RECALLEDKITS SET   "

                sSql = sSql & " RKC_ACTIONTAKEN = ?, "
                ' If ActionTaken or ActUSCode is Nothing, the column stays NULL and the row still
                ' appears in GetRecallItemsforMarking.
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.ActionTaken), DBNull.Value))
                sSql = sSql & " RKC_REMARKS = ?, "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.Remarks), DBNull.Value))
                sSql = sSql & " RKC_ACTUSCODE = ? "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.ActUSCode), DBNull.Value))

                ' The row is matched on item code, batch and sterilisation serial only, so every
                ' RECALLEDKITS row with that combination is updated, whatever its document number.
                ' A key sent as DBNull compares as "= NULL" and updates no rows.
                sSql = sSql & "    Where IT_CODE=? "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.Itemcode), DBNull.Value))
                sSql = sSql & "   AND ITC_BATCHNO=? "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.Batchno), DBNull.Value))
                sSql = sSql & "   AND STN_SLNO=? "
                OleDbCmd.Parameters.AddWithValue("?", If(CObj(_CSSDRecallItems.Stnslno), DBNull.Value))

                OleDbCmd.CommandText = sSql
                OleDbCmd.ExecuteNonQuery()

            Next
            ' The commit runs only after every update has run without error.
            Trans.Commit()
            OleDbCon.Close()
            Return True
        Catch ex As Exception
            clsStr.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Trans.Rollback()
            Return False
        Finally
            OleDbCmd.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists recalls that have both action columns filled in, optionally limited to a recall-date
    ''' range.
    ''' </summary>
    Public Function GetRecallItemMarkingView(Optional ByVal fromdate As Date = #12:00:00 AM#, Optional ByVal todate As Date = #12:00:00 AM#) _
    As DataTable
        Dim clsStr As New AppSettings
        Dim OleDbCon As New OleDbConnection
        Dim OleDbCmd As New OleDbCommand
        Dim dtModules As New DataTable
        Dim sSql As String = ""

        Try
            sClinicalUser = clsStr.GetClinicalUser

            OleDbCon.ConnectionString = clsStr.GetConnectionString()
            OleDbCon.Open()
            OleDbCmd.Connection = OleDbCon

            sSql += "SELECT RECALLEDKITS.IT_CODE,RECALLEDKITS.STN_SLNO,ITC_DOCNO,ITC_SLNO,ITC_DOCTYPE, "
            sSql += "  meddesc.ITC_DESC, "
            sSql += "  RECALLEDKITS.ITC_BATCHNO, "
            sSql += "  RECALLEDKITS.OU_CODE,OUTLET.OUC_DESC, "
            sSql += "  RECALLEDKITS.RKC_RECALLREASON,RKD_RECALLDATE,RKC_ACTIONTAKEN,RKC_REMARKS,  "
            sSql += "      TO_CHAR(STD_ENDTIME,'DD/MM/YYYY')STD_ENDTIME"
            sSql += "      FROM RECALLEDKITS,meddesc,OUTLET   "
            sSql += "     WHERE RECALLEDKITS.IT_CODE=meddesc.IT_CODE(+) "
            ' These conditions are the opposite of the null checks in GetRecallItemsforMarking, so
            ' each recall row appears in exactly one of the two lists.
            sSql += "   AND RECALLEDKITS.RKC_ACTIONTAKEN IS NOT NULL "
            sSql += "   AND RECALLEDKITS.RKC_ACTUSCODE IS NOT NULL    "
            sSql += "   AND RECALLEDKITS.OU_CODE=OUTLET.OU_CODE(+)   "

            ' A date left at its default (Date.MinValue) means no date filter, so the range
            ' filter below is added only when both dates are given.
            If fromdate = Date.MinValue Or todate = Date.MinValue Then

            Else

                ' The dates are written as invariant dd/MM/yyyy text and parsed back by TO_DATE,
                ' so the server locale does not change the result.
                sSql += "      AND ( RECALLEDKITS.RKD_RECALLDATE >= to_date('" + fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/mm/YYYY' ) ) and    "
                ' One day is added to todate so recalls made at any time on the last day are
                ' included. For example, 05/03 to 07/03 keeps RKD_RECALLDATE from midnight on
                ' 05/03 up to and including midnight on 08/03.
                sSql += "      ( RECALLEDKITS.RKD_RECALLDATE <= to_date('" + todate.AddDays(1).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/mm/YYYY' ) )   "
            End If



            OleDbCmd.CommandText = sSql
            Using dr As OleDbDataReader = OleDbCmd.ExecuteReader
                dtModules.Load(dr)
            End Using
            OleDbCon.Close()
            Return dtModules
        Catch ex As Exception
            ' As in the other readers, a failure is logged with the request URL and the caller
            ' gets Nothing rather than an empty table.
            clsStr.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCmd.Dispose()
            OleDbCon.Dispose()
        End Try
    End Function
#End Region

End Class
