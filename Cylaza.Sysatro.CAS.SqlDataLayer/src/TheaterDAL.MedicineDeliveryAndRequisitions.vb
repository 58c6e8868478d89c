' Reads and updates medicine and procedure requisition data for the theatre screens, using OleDb
' and Oracle-style SQL (NVL, sysdate, to_date, (+) outer joins, INITCAP, || concatenation). Each
' method opens its own connection from AppSettings.GetConnectionString and builds its query as a
' string with positional ? markers. Parameters are added right after each marker, so the order of
' AddWithValue calls matches the order of the markers. Reads load the rows into a DataTable. On an
' exception they log through SaveTextToFile and return Nothing. The two save methods run all their
' updates in one transaction and return True or False. A requisition is accepted by
' SaveMedicineAcceptence, then appears in GetMedicineDeliveryMaster while DRC_ISSUED is 'N', and
' SaveMedicineDelivery sets it to 'Y', which removes it from that list.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class TheaterDAL


    ''' <summary>
    ''' Lists requisitions for one outlet that are accepted ('Y') but not yet issued ('N') and whose
    ''' bill is not cancelled. The join on BMC_SLNO limits the list to requisitions that have a
    ''' bill. On failure it returns Nothing, not an empty table, so callers must check for both.
    ''' </summary>
    Public Function GetMedicineDeliveryMaster(ByVal ouCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim connection As New System.Data.OleDb.OleDbConnection
        Dim command As New System.Data.OleDb.OleDbCommand
        Dim datatableToReturn As New DataTable
        Dim query As String = ""
        Try
            connection.ConnectionString = _AppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            query = " SELECT PBILLMAST.BMC_SLNO, "
            query += "        PATDRGREQMST.DRD_DATE,  "
            query += "        PATDRGREQMST.PH_CODE,  "
            ' A correlated scalar subquery gives the pharmacy name only while that pharmacy's
            ' PHC_STATUS is 'Y'. Otherwise the Pharmecy column is null, but the requisition row is
            ' still returned.
            query += " (SELECT    PHC_NAME " _
                   & "                FROM PHARMACY " _
                   & "             WHERE PHC_STATUS = 'Y' and PHARMACY.PH_CODE= PATDRGREQMST.PH_CODE) Pharmecy,"
            query += "        PATDRGREQMST.DRC_ACCEPT,  "
            query += "        PATDRGREQMST.DRC_ACCUSCODE, "
            query += "        PATDRGREQMST.DRD_ACCEPTDATE, "
            query += "        PATDRGREQMST.DR_SLNO, "
            query += "        PBILLMAST.BM_NO,    "
            query += "      PBILLMAST.BMD_DATE,    "
            query += "      PBILLMAST.PT_NO, "
            ' The display name is built from the salutation alias with its dots stripped, then ".
            ' " and the bill's patient name. For example, alias "Mr." and name "NAME" give "Mr.
            ' NAME".
            query += "      (REPLACE(SALUTATION.SAC_ALIAS,'.','') || '. '|| PBILLMAST.HOC_PTNAME)HOC_PTNAME "
            ' The comma joins are inner joins, so a bill whose SA_CODE has no SALUTATION row drops
            ' out of the result entirely.
            query += "    FROM PBILLMAST,PATDRGREQMST,SALUTATION "
            query += " WHERE PATDRGREQMST.BMC_SLNO = PBILLMAST.BMC_SLNO AND SALUTATION.SA_CODE=PBILLMAST.SA_CODE AND  "
            query += "        PATDRGREQMST.DRC_ACCEPT = 'Y' AND "
            query += "        PATDRGREQMST.DRC_ISSUED = 'N' AND "
            query += "        PATDRGREQMST.OU_CODE = ? and  "
            ' OleDb binds ? markers by position and ignores the "?" name. If ouCode is Nothing,
            ' Trim throws, and the catch returns Nothing.
            command.Parameters.AddWithValue("?", ouCode.Trim())
            query += "        PBILLMAST.BMC_cancel = 'N'  "
            command.CommandText = query
            ' Load reads every row before the Using block disposes the reader, so the table stays
            ' usable after the connection closes.
            Using _OleDbDataReader As OleDb.OleDbDataReader = command.ExecuteReader
                datatableToReturn.Load(_OleDbDataReader)
            End Using
            ' The connection is closed before returning. The Finally block closes it again, and a
            ' second Close on an OleDbConnection does nothing.
            connection.Close()
            Return datatableToReturn
        Catch ex As Exception
            ' The log text combines the type name, method name, exception message and the current
            ' request's raw URL, so this path expects to run inside an HTTP request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
            _AppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the bill lines for one bill serial number: medicine description, category alias,
    ''' batch, expiry, quantity and MRP, sorted by description. Inner joins leave out lines whose
    ''' item has no MEDDESC row or whose medicine has no MEDCATEGORY row.
    ''' </summary>
    Public Function GetMedicineAcceptanceDetails(ByVal BmcSlno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim connection As New System.Data.OleDb.OleDbConnection
        Dim command As New System.Data.OleDb.OleDbCommand
        Dim datatableToReturn As New DataTable
        Dim query As String = ""
        Try
            connection.ConnectionString = _AppSettings.GetConnectionString
            connection.Open()
            command.Connection = connection
            query = "   SELECT MEDDESC.ITC_DESC,    "
            query += "         MEDCATEGORY.MCC_ALIAS,    "
            query += "         PBILLDETL.ITC_BATCHNO,    "
            query += "         PBILLDETL.ITD_EXPDATE,    "
            query += "         PBILLDETL.BDN_QTY,    "
            query += "         PBILLDETL.ITN_MRP "
            query += "    FROM PBILLDETL,    "
            query += "         MEDDESC,    "
            query += "         MEDCATEGORY   "
            query += "   WHERE ( MEDDESC.IT_CODE = PBILLDETL.IT_CODE ) and   "
            query += "         ( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE )  and  "
            query += "              PBILLDETL.BMC_SLNO = ?  "
            ' Trim throws when BmcSlno is Nothing, which ends in the logged Nothing result.
            command.Parameters.AddWithValue("?", BmcSlno.Trim())
            ' ORDER BY is added after the only marker, so the binding order does not change.
            query += "order by MEDDESC.ITC_DESC "
            command.CommandText = query
            Using _OleDbDataReader As OleDb.OleDbDataReader = command.ExecuteReader
                datatableToReturn.Load(_OleDbDataReader)
            End Using
            connection.Close()
            Return datatableToReturn
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
            _AppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Marks each listed requisition serial number as accepted by usCode and stamps it with the
    ''' database's sysdate. All updates share one transaction. An empty list commits nothing and
    ''' returns True. A serial number that matches no row updates zero rows without error. A
    ''' duplicate entry re-runs the same update with a later timestamp.
    ''' </summary>
    Public Function SaveMedicineAcceptence(ByVal listDrSlno As List(Of String), ByVal usCode As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _Oletransaction As System.Data.OleDb.OleDbTransaction
        Dim _saveCount As Integer = 0
        Dim query As String = ""
        ' IsSaved starts as False. Only a successful commit sets it to True.
        Dim IsSaved As Boolean
        _saveCount = 0
        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        ' The connection is opened and the transaction started before the Try, so an error here
        ' reaches the caller as an exception rather than a False result.
        _Oletransaction = _OleDbConnection.BeginTransaction()
        _OleDbCommand.Transaction = _Oletransaction
        Try
           For Each item As String In listDrSlno
                ' The same command is reused for every item, so its parameters must be cleared
                ' each time. Without this, the second pass would hold four parameters for two
                ' markers. Positional binding would then use the first item's values, and the
                ' first row would be updated again.
                _OleDbCommand.Parameters.Clear()
                query = " UPDATE ""PATDRGREQMST"" "
                query += "   SET ""DRC_ACCEPT"" = 'Y', "
                query += "       ""DRC_ACCUSCODE"" = ?, "
                _OleDbCommand.Parameters.AddWithValue("?", If(usCode, ""))
                ' sysdate is the database server's clock, not the web server's.
                query += "       ""DRD_ACCEPTDATE"" = sysdate "
                query += " WHERE ""DR_SLNO"" = ? "
                _OleDbCommand.Parameters.AddWithValue("?", item.Trim())


                _OleDbCommand.CommandText = query
                ' The result of ExecuteNonQuery is ignored, so zero matched rows still counts as
                ' success.
                _OleDbCommand.ExecuteNonQuery()
            Next

            ' The commit happens only after every item has run, so either all acceptances are kept
            ' or none are.
            _Oletransaction.Commit()
            IsSaved = True
        Catch ex As Exception
            ' Rollback undoes the updates already made for earlier items in the list.
            _Oletransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            IsSaved = False
        Finally
            _OleDbConnection.Close()
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
        Return IsSaved
    End Function

    ''' <summary>
    ''' Marks requisitions as issued by the user on each DTO. Rows are identified by DRD_DATE plus
    ''' PH_CODE, not by serial number, so every pending requisition with that exact timestamp and
    ''' pharmacy is issued together. The guards on DRC_ISSUED and DRC_ISSUSCODE leave issued rows
    ''' untouched, so repeating a call updates nothing and still returns True.
    ''' </summary>
    Public Function SaveMedicineDelivery(ByVal ListDelivery As List(Of TheatreMedcineDeliveryDTO)) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _Oletransaction As System.Data.OleDb.OleDbTransaction
        Dim _saveCount As Integer = 0
        Dim query As String = ""
        Dim IsSaved As Boolean
        _saveCount = 0
        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _Oletransaction = _OleDbConnection.BeginTransaction()
        _OleDbCommand.Transaction = _Oletransaction
        Try
            For Each item As TheatreMedcineDeliveryDTO In ListDelivery
                _OleDbCommand.Parameters.Clear()
                query = " UPDATE ""PATDRGREQMST"" "
                query += "   SET ""DRC_ISSUED"" = 'Y', ""DRC_ISSUSCODE"" = ? "
                ' If item or item.UserCode is Nothing, an exception is thrown here. The whole
                ' batch then rolls back and the method returns False.
                _OleDbCommand.Parameters.AddWithValue("?", item.UserCode.Trim())
                ' The Oracle mask 'dd/MM/yyyy HH12:MI:SS AM' parses the string made on the next
                ' line. For example, 14:07:09 is sent as "02:07:09 PM" and read back as 14:07:09.
                ' Fractions of a second are not sent, so the match is to whole seconds.
                query += " WHERE     ""DRD_DATE"" =to_date(?,'dd/MM/yyyy HH12:MI:SS AM') "
                ' InvariantCulture keeps the '/' separators and the AM/PM designators fixed,
                ' whatever the thread's culture. Otherwise the Oracle mask could fail to parse the
                ' string.
                _OleDbCommand.Parameters.AddWithValue("?", item.DrdDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                query += "       AND ""PH_CODE"" = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(item.PhCode, ""))
                query += "       AND ""DRC_ISSUED"" = 'N' "
                ' Requiring a null issuer as well as 'N' means a row with an issuer code already
                ' recorded is never overwritten.
                query += "       AND ""DRC_ISSUSCODE"" IS NULL "


                _OleDbCommand.CommandText = query
                _OleDbCommand.ExecuteNonQuery()
            Next

            _Oletransaction.Commit()
            IsSaved = True
        Catch ex As Exception
            _Oletransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            IsSaved = False
        Finally
            _OleDbConnection.Close()
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
        Return IsSaved
    End Function

    ''' <summary>
    ''' Get patient wise medicine requisitions
    ''' </summary>
    Public Function GetPatientNumberWiseRequistions(ByVal Ptno As String, ByVal checkedStat As String) As DataTable
        ' Combines outpatient requisitions (no IP_NO, matched on the requisition's PT_NO) with
        ' inpatient ones (joined to IPADMISS on IP_NO and matched on the admission's PT_NO). The
        ' two kinds are tagged 'OP' and 'IP' in STAT. Cancelled requisitions are excluded. Four
        ' parameters are bound in this order: Ptno, HoCode, Ptno, HoCode.
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _DataTable As New DataTable
        Dim query As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            query = " SELECT * "
            query += "    FROM (SELECT PATDRGREQMST.DRD_DATE, "
            query += "                 PATIENT.PT_NO, "
            query += "                 PATIENT.PTC_PTNAME, "
            query += "                 PATDRGREQMST.PH_CODE, "
            query += "                 PATDRGREQMST.DR_SLNO, "
            query += "                 PATDRGREQMST.DO_CODE, "
            ' A missing priority is reported as 'L'.
            query += "                 NVL (PATDRGREQMST.DRC_PRIORITY, 'L') DRC_PRIORITY, "
            query += "                 PATDRGREQMST.OU_CODE, "
            query += "                  OUTLET.OUC_DESC,"
            query += "                 'OP' STAT, "
            query += "                 SALUTATION.SAC_ALIAS, "
            query += "                 INITCAP ( "
            ' The search string is the alias plus a dot, which is one character longer than the
            ' alias, so it never occurs in it and REPLACE returns the alias unchanged. The name is
            ' then alias, a space and the patient name, with INITCAP capitalising each word. For
            ' example, alias 'MR' and name 'ANIL' give 'Mr Anil'.
            query += "                    REPLACE (SALUTATION.SAC_ALIAS, SALUTATION.SAC_ALIAS || '.') "
            query += "                    || ' ' "
            query += "                    || PATIENT.PTC_PTNAME) "
            query += "                    PATIENTNAME, "
            ' BILLED is 'Y' when the requisition has a bill serial number and 'N' when it does
            ' not.
            query += "                 INITCAP (DOCTOR.DOC_NAME) DOC_NAME,(CASE WHEN PATDRGREQMST.BMC_SLNO IS NULL THEN 'N' ELSE 'Y' END) BILLED  "
            query += "            FROM PATDRGREQMST, "
            query += "                 PATIENT, "
            query += "                 SALUTATION, "
            query += "                 DOCTOR, "
            query += "                 OUTLET"
            query += "           WHERE     PATDRGREQMST.PT_NO = PATIENT.PT_NO "
            ' The (+) outer joins keep patients with no salutation row and requisitions with no
            ' doctor row, with null columns. OUTLET is an inner join, so the outlet must exist.
            query += "                 AND PATIENT.SA_CODE = SALUTATION.SA_CODE(+) "
            query += "                 AND PATDRGREQMST.DO_CODE = DOCTOR.DO_CODE(+) "
            ' Requiring no IP_NO keeps this branch apart from the inpatient branch below.
            query += "                 AND PATDRGREQMST.IP_NO IS NULL "
            query += "                 AND PATDRGREQMST.DRC_CANCEL IS NULL "
            query += "                 AND PATDRGREQMST.PT_NO = ? "
            ' A Nothing patient number is bound as an empty string rather than throwing.
            _OleDbCommand.Parameters.AddWithValue("?", If(Ptno, ""))
            query += "                 AND OUTLET.OU_CODE = PATDRGREQMST.OU_CODE"
            ' Only the exact value "T" limits the results to outlets whose OUC_TYPE is 'T'. Any
            ' other value, including Nothing, returns requisitions from every outlet.
            If (checkedStat = "T") Then
                query += "                 AND PATDRGREQMST.OU_CODE IN (SELECT OU_CODE "
                query += "                                                FROM OUTLET "
                query += "                                               WHERE OUC_TYPE = 'T') "
            End If

            query += "                 AND PATDRGREQMST.DRC_MHCODE = ? "
            ' Reads HoCode from the current session. If the key is missing, ToString throws, and
            ' the method logs and returns Nothing.
            _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            ' UNION matches columns by position, so both SELECT lists must keep the same order and
            ' types. It also removes rows that are identical in both branches.
            query += "          UNION "
            query += "          SELECT PATDRGREQMST.DRD_DATE, "
            query += "                 IPADMISS.PT_NO, "
            query += "                 IPADMISS.PTC_PTNAME, "
            query += "                 PATDRGREQMST.PH_CODE, "
            query += "                 PATDRGREQMST.DR_SLNO, "
            query += "                 PATDRGREQMST.DO_CODE, "
            query += "                 NVL (PATDRGREQMST.DRC_PRIORITY, 'L') DRC_PRIORITY, "
            query += "                 PATDRGREQMST.OU_CODE, "
            query += "                  OUTLET.OUC_DESC,"
            query += "                 'IP' STAT, "
            query += "                 SALUTATION.SAC_ALIAS, "
            query += "                 INITCAP ( "
            query += "                    REPLACE (SALUTATION.SAC_ALIAS, SALUTATION.SAC_ALIAS || '.') "
            query += "                    || ' ' "
            query += "                    || IPADMISS.PTC_PTNAME) "
            query += "                    PATIENTNAME, "
            query += "                 INITCAP (DOCTOR.DOC_NAME) DOC_NAME,(CASE WHEN PATDRGREQMST.BMC_SLNO IS NULL THEN 'N' ELSE 'Y' END) BILLED "
            query += "            FROM PATDRGREQMST, "
            query += "                 IPADMISS, "
            query += "                 SALUTATION, "
            query += "                 DOCTOR, "
            query += "                 OUTLET"
            query += "           WHERE     PATDRGREQMST.IP_NO = IPADMISS.IP_NO "
            query += "                 AND IPADMISS.SA_CODE = SALUTATION.SA_CODE(+) "
            query += "                 AND PATDRGREQMST.DO_CODE = DOCTOR.DO_CODE(+) "
            query += "                 AND PATDRGREQMST.DRC_CANCEL IS NULL "
            ' This branch filters on the admission's PT_NO, so inpatient requisitions are found
            ' through IPADMISS even when the requisition's own PT_NO differs.
            query += "                 AND IPADMISS.PT_NO = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(Ptno, ""))
            query += "                  AND OUTLET.OU_CODE = PATDRGREQMST.OU_CODE"
            If (checkedStat = "T") Then
                query += "             AND PATDRGREQMST.OU_CODE IN (SELECT OU_CODE "
                query += "                                                FROM OUTLET "
                query += "                                               WHERE OUC_TYPE = 'T') "
            End If

            query += "                 AND PATDRGREQMST.DRC_MHCODE = ? "
            ' This is the fourth and last parameter. It matches the second DRC_MHCODE marker.
            _OleDbCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            query += "                 ) MEDICINE "
            ' Sorted newest requisition first. DR_SLNO breaks ties between requisitions with the
            ' same timestamp.
            query += " ORDER BY DRD_DATE DESC, DR_SLNO "

            _OleDbCommand.CommandText = query
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbConnection.Close()
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
            _AppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get medicine request details on requisition number
    ''' </summary>
    Public Function GetRequesitionDetails(ByVal DrSlno As String) As DataTable
        ' Returns the requested items, quantities and rates for one requisition serial number. The
        ' inner join with MEDDESC drops items that have no description row, and an unknown serial
        ' number gives an empty table.
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _DataTable As New DataTable
        Dim query As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            query = " SELECT PATDRGREQDET.IT_CODE, "
            query += "       PATDRGREQDET.DRN_QTY, "
            query += "       PATDRGREQDET.DR_SLNO, "
            query += "       PATDRGREQDET.ITN_RATE, "
            query += "       MEDDESC.ITC_DESC "
            query += "  FROM PATDRGREQDET, MEDDESC "
            query += " WHERE PATDRGREQDET.IT_CODE = MEDDESC.IT_CODE "
            query += "       AND PATDRGREQDET.DR_SLNO = ? "
            ' A Nothing serial number is sent as an empty string instead of throwing.
            _OleDbCommand.Parameters.AddWithValue("?", If(DrSlno, ""))


            _OleDbCommand.CommandText = query
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbConnection.Close()
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
            _AppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists procedure requisition lines not yet marked (PAC_MARK 'N') for one outlet and MhCode
    ''' value. Inpatient lines come through IPADMISS and outpatient lines require no IP_NO. The
    ''' rate, discount and net amount columns are fixed at 0.0 for every row. Parameters are bound
    ''' as OuCode, MhCode, OuCode, MhCode.
    ''' </summary>
    Public Function GetPendingProcedureRequisitions(ByVal MhCode As String, ByVal OuCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim _DataTable As New DataTable
        Dim query As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            query = " SELECT * "
            query += "    FROM (SELECT PATIENT.PT_NO, "
            query += "                 PATIENT.PTC_PTNAME, "
            query += "                 PATPROCDREQDET.PRN_QTY, "
            query += "                 PATPROCDREQDET.PR_SLNO, "
            query += "                 PATPROCDREQDET.PD_CODE, "
            query += "                 PATPROCDREQMST.LB_CODE LB_CODE, "
            query += "                 PATPROCDREQDET.PAC_MARK, "
            query += "                 0.0 PDN_RATE, "
            query += "                 0.0 BMN_DISPER, "
            query += "                 0.0 BMN_DISAMT, "
            query += "                 0.0 BMN_NETAMT, "
            query += "                 PRODESCRIPTION.PDC_DESC, "
            query += "                 PROCATEGORY.PCC_TYPE, "
            query += "                 'IP' STAT, "
            query += "                  OUTLET.OUC_DESC,"
            ' Maps the category letter to a readable type. A letter outside A, D, L, O, P, R and V
            ' gives a null ProcedType.
            query += "                 CASE "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'A' "
            query += "                    THEN "
            query += "                       'Ayurveda' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'D' "
            query += "                    THEN "
            query += "                       'Doctor Procedure' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'L' "
            query += "                    THEN "
            query += "                       'Lab' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'O' "
            query += "                    THEN "
            query += "                       'Other' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'P' "
            query += "                    THEN "
            query += "                       'Physiotherapy' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'R' "
            query += "                    THEN "
            query += "                       'Radiology' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'V' "
            query += "                    THEN "
            query += "                       'Registration and Consultation' "
            query += "                 END "
            query += "                    ProcedType, "
            query += "                 INITCAP ( "
            ' The search string is longer than the alias, so REPLACE leaves it unchanged, and
            ' INITCAP turns alias 'MR' plus name 'ANIL' into 'Mr Anil'.
            query += "                    REPLACE (SALUTATION.SAC_ALIAS, SALUTATION.SAC_ALIAS || '.') "
            query += "                    || ' ' "
            query += "                    || PATIENT.PTC_PTNAME) "
            query += "                    PATIENTNAME "
            query += "            FROM PATPROCDREQMST, "
            query += "                 PATPROCDREQDET, "
            query += "                 PRODESCRIPTION, "
            query += "                 PROGROUP, "
            ' The inpatient branch reaches PATIENT through IPADMISS, and it takes the salutation
            ' from the admission's SA_CODE rather than the patient's.
            query += "                 IPADMISS, "
            query += "                 PATIENT, "
            query += "                 PROCATEGORY, "
            query += "                 SALUTATION, "
            query += "                 OUTLET"
            query += "           WHERE     (PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO) "
            ' Only lines still marked 'N' are pending. Lines with any other mark drop out of both
            ' branches.
            query += "                 AND PATPROCDREQDET.PAC_MARK = 'N' "
            query += "                 AND PRODESCRIPTION.PD_CODE = PATPROCDREQDET.PD_CODE "
            query += "                 AND PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE "
            query += "                 AND PROGROUP.PC_CODE = PROCATEGORY.PC_CODE "
            query += "                 AND IPADMISS.IP_NO = PATPROCDREQMST.IP_NO "
            query += "                 AND PATIENT.PT_NO = IPADMISS.PT_NO "
            query += "                 AND IPADMISS.SA_CODE = SALUTATION.SA_CODE(+) "
            ' Inner join to OUTLET: a requisition whose outlet code has no OUTLET row is left out,
            ' even when it matches the OuCode parameter.
            query += "                 AND OUTLET.OU_CODE = PATPROCDREQMST.OU_CODE"
            query += "                 AND PATPROCDREQMST.OU_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            query += "                 AND PATPROCDREQMST.PRC_MHCODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            ' UNION removes duplicates. Each row carries PR_SLNO and PD_CODE, so two lines
            ' collapse only when they are identical in every column, including quantity.
            query += "          UNION "
            query += "          SELECT PATIENT.PT_NO, "
            query += "                 PATIENT.PTC_PTNAME, "
            query += "                 PATPROCDREQDET.PRN_QTY, "
            query += "                 PATPROCDREQDET.PR_SLNO, "
            query += "                 PATPROCDREQDET.PD_CODE, "
            query += "                 PATPROCDREQMST.LB_CODE LB_CODE, "
            query += "                 PATPROCDREQDET.PAC_MARK, "
            query += "                 0.0 PDN_RATE, "
            query += "                 0.0 BMN_DISPER, "
            query += "                 0.0 BMN_DISAMT, "
            query += "                 0.0 BMN_NETAMT, "
            query += "                 PRODESCRIPTION.PDC_DESC, "
            query += "                 PROCATEGORY.PCC_TYPE, "
            query += "                 'OP' STAT, "
            query += "                  OUTLET.OUC_DESC,"
            query += "                 CASE "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'A' "
            query += "                    THEN "
            query += "                       'Ayurveda' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'D' "
            query += "                    THEN "
            query += "                       'Doctor Procedure' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'L' "
            query += "                    THEN "
            query += "                       'Lab' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'O' "
            query += "                    THEN "
            query += "                       'Other' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'P' "
            query += "                    THEN "
            query += "                       'Physiotherapy' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'R' "
            query += "                    THEN "
            query += "                       'Radiology' "
            query += "                    WHEN PROCATEGORY.PCC_TYPE = 'V' "
            query += "                    THEN "
            query += "                       'Registration and Consultation' "
            query += "                 END "
            query += "                    ProcedType, "
            query += "                 INITCAP ( "
            query += "                    REPLACE (SALUTATION.SAC_ALIAS, SALUTATION.SAC_ALIAS || '.') "
            query += "                    || ' ' "
            query += "                    || PATIENT.PTC_PTNAME) "
            query += "                    PATIENTNAME "
            query += "            FROM PATPROCDREQMST, "
            query += "                 PATPROCDREQDET, "
            query += "                 PRODESCRIPTION, "
            query += "                 PROGROUP, "
            query += "                 PATIENT, "
            query += "                 PROCATEGORY, "
            query += "                 SALUTATION, "
            query += "                 OUTLET"
            query += "           WHERE     (PATPROCDREQMST.PR_SLNO = PATPROCDREQDET.PR_SLNO) "
            query += "                 AND PATPROCDREQDET.PAC_MARK = 'N' "
            query += "                 AND PRODESCRIPTION.PD_CODE = PATPROCDREQDET.PD_CODE "
            query += "                 AND PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE "
            query += "                 AND PROGROUP.PC_CODE = PROCATEGORY.PC_CODE "
            query += "                 AND PATIENT.PT_NO = PATPROCDREQMST.PT_NO "
            query += "                 AND PATIENT.SA_CODE = SALUTATION.SA_CODE(+) "
            ' Requiring no IP_NO keeps admitted patients' requisitions out of the outpatient
            ' branch, so they are not listed twice with different STAT values.
            query += "                 AND PATPROCDREQMST.IP_NO IS NULL "
            query += "                 AND OUTLET.OU_CODE = PATPROCDREQMST.OU_CODE"
            query += "                 AND PATPROCDREQMST.OU_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(OuCode, ""))
            ' The closing parenthesis ends the combined subquery, named Procedures. The outer
            ' SELECT * sorts it as a whole.
            query += "                 AND PATPROCDREQMST.PRC_MHCODE = ?) Procedures "
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            ' Sorted by procedure description only, so rows with the same description come back in
            ' no fixed order.
            query += "ORDER BY PDC_DESC "

            _OleDbCommand.CommandText = query
            ' All rows are loaded before the reader is disposed. An empty result gives an empty
            ' table, not Nothing.
            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbConnection.Close()
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
            _AppSettings = Nothing
        End Try
    End Function

End Class
