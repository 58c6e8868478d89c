' Records radiology result deliveries and builds dashboard tables from scan and billing data
' through OleDb. The save method opens one connection and one transaction for a whole list of
' deliveries. For each delivery it inserts a delivery row and flags the scan result as delivered,
' and can also log the issue of every film recorded for that scan; it commits only if no step
' throws. The three dashboard readers each build an Oracle-dialect query, filtered by a machine
' code and a day, week or month window, and load the result into a DataTable. Each method opens
' its own connection, shares no state with the others, logs any caught exception through
' AppSettings.SaveTextToFile and returns False or Nothing instead of rethrowing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OracleClient
Imports System.Data.OleDb

Partial Public Class RadiologyDAL


    ''' <summary>
    ''' Returns True only after every DTO has been written and the transaction has committed. An
    ''' empty list commits an empty transaction and returns True. Any exception inside the loop
    ''' rolls back all items, including ones that had already succeeded. Opening the connection and
    ''' beginning the transaction happen before the Try, so a failure there reaches the caller
    ''' instead of being logged.
    ''' </summary>
    Public Function SaveDeliveryOnPrinting(ByVal RadDeliDToList As List(Of RadiologyResultDeliveryDTO)) As Boolean
        Dim objAppSettings As New AppSettings
        Dim Ocm As New OleDbCommand
        Dim Ocn As New OleDbConnection
        Dim Sql As String = ""
        Dim dtScan As New DataTable
        Ocn.ConnectionString = objAppSettings.GetConnectionString
        Ocn.Open()
        Ocm.Connection = Ocn
        Dim trnx As OleDbTransaction
        ' Every statement below runs on this one command, and the command is bound to this
        ' transaction, so the whole list is a single unit of work.
        trnx = Ocn.BeginTransaction
        Ocm.Transaction = trnx
        Try

            For Each RadiologyDlvry As RadiologyResultDeliveryDTO In RadDeliDToList
                With RadiologyDlvry
                    ' PdCode fills both PD_CODE and TSC_PDCODESUB, and the delivery time is the
                    ' database clock. Literal values have single quotes doubled, so O'Brien
                    ' becomes 'O''Brien'. Calling Trim on a Nothing key throws, which rolls back
                    ' the batch.
                    Sql = "    INSERT INTO testresultdelivery (BMC_SLNO,"
                    Sql = Sql + "                                 BMC_CNT,"
                    Sql = Sql + "                                 PD_CODE,"
                    Sql = Sql + "                                 TSC_PDCODESUB,"
                    Sql = Sql + "                                 TSD_DELIVERYTIME,"
                    Sql = Sql + "                                 TSC_DELIVEREDBY,"
                    Sql = Sql + "                                 TSC_DELIVEREDTO,"
                    Sql = Sql + "                                 TSC_TRANSMODE,"
                    Sql = Sql + "                                 TSC_TYPE)"
                    Sql = Sql + "      VALUES ('" & .BmcSlno.Trim.Replace("'", "''") & "',"
                    Sql = Sql + "                             '" & .BmcCnt.Trim.Replace("'", "''") & "',"
                    Sql = Sql + "                             '" & .PdCode.Trim.Replace("'", "''") & "',"
                    Sql = Sql + "                             '" & .PdCode.Trim.Replace("'", "''") & "',"
                    Sql = Sql + "             sysdate,"
                    Sql = Sql + "                             '" & Replace(.UsCode, "'", "''") & "',"
                    ' OleDb binds "?" markers by position, in the order parameters are added, not
                    ' by name. That is why the parameter below can have an empty name and carries
                    ' DeliverdTo as this column's value.
                    Sql = Sql + "                           ?,"
                    Sql = Sql + "                             '',"
                    Sql = Sql + "                             'RAD')"
                    Ocm.CommandText = Sql
                    ' The command is reused for every statement and item, so clearing stops
                    ' parameters from earlier iterations piling up behind the single "?" marker.
                    Ocm.Parameters.Clear()
                    Dim prmTo As OleDbParameter
                    prmTo = New OleDbParameter("", OleDbType.VarChar)
                    prmTo.Value = .DeliverdTo.Trim
                    Ocm.Parameters.Add(prmTo)
                    Dim iCntHd As Integer = Ocm.ExecuteNonQuery()
                    ' If no scanresult row matches the three keys, the throw below rolls back the
                    ' whole list, not just this item.
                    If iCntHd > 0 Then
                        Sql = "                                  UPDATE scanresult "
                        Sql = Sql + "     SET SRC_DELIVERED = 'Y', SRC_REPSTATUS = 'I'"
                        Sql = Sql + "   WHERE BMC_SLNO = '" + .BmcSlno.Trim.Replace("'", "''") + "' AND BMC_CNT = '" + .BmcCnt.Trim.Replace("'", "''") + "' AND PD_CODE = '" + .PdCode.Trim.Replace("'", "''") + "'"
                        Ocm.CommandText = Sql
                        Dim iCntHistDetl As Integer = Ocm.ExecuteNonQuery()
                        If iCntHistDetl <= 0 Then
                            Throw New System.Exception("scanresult Not Updated in Single Result delivery")
                        End If
                    End If
                    ' Film logging depends only on this flag, not on the outcome of the scanresult
                    ' update above.
                    If .AllFilimDetails = "Y" Then
                        ' A fresh table is needed for each item because Load would otherwise add
                        ' these rows to the film codes of the previous DTO.
                        dtScan = New DataTable
                        Sql = "                      Select fl_CODE"
                        Sql = Sql + "    FROM radiologyfilmdetl"
                        Sql = Sql + "   WHERE BMC_SLNO = '" + .BmcSlno.Trim.Replace("'", "''") + "' AND BMC_CNT = '" + .BmcCnt.Trim.Replace("'", "''") + "' AND PD_CODE = '" + .PdCode.Trim.Replace("'", "''") + "'"
                        Ocm.CommandText = Sql
                        ' The Using closes the reader before the same command and connection run
                        ' the inserts in the loop below.
                        Using ODr As OleDbDataReader = Ocm.ExecuteReader()
                            dtScan.Load(ODr)
                        End Using
                        ' Runs once per film code found; a scan with no film rows writes nothing
                        ' here. R is typed Object, so R("fl_CODE") is a late-bound
                        ' default-property call on the DataRow.
                        For Each R As Object In dtScan.Rows
                            Sql = "                        INSERT INTO radiologyfilmmovementdetl (BMC_SLNO,"
                            Sql = Sql + "                                       BMC_CNT,"
                            Sql = Sql + "                                       PD_CODE,"
                            Sql = Sql + "                                       fl_code,"
                            Sql = Sql + "                                       rfd_date,"
                            Sql = Sql + "                                       scan_no,"
                            Sql = Sql + "                                       rfc_remarks,"
                            Sql = Sql + "                                       rfc_type)"
                            Sql = Sql + "     VALUES ('" & .BmcSlno.Trim.Replace("'", "''") & "',"
                            Sql = Sql + "                        '" & .BmcCnt.Trim.Replace("'", "''") & "',"
                            Sql = Sql + "                        '" & .PdCode.Trim.Replace("'", "''") & "',"
                            Sql = Sql + "                        '" & R("fl_CODE").ToString.Replace("'", "''") & "',"
                            Sql = Sql + "             sysdate,"
                            ' This scalar subquery takes scan_no from the matching scanresult row.
                            ' It yields NULL if no row matches. If more than one row matches,
                            ' Oracle raises an error, which rolls back the batch.
                            Sql = Sql + "             (select scan_no from scanresult where BMC_SLNO='" & .BmcSlno.Trim.Replace("'", "''") & "' and pd_code='" & .PdCode.Trim.Replace("'", "''") & "' and BMC_CNT='" & .BmcCnt.Trim.Replace("'", "''") & "'  ),"
                            ' Second use of DeliverdTo, here stored as rfc_remarks; rfc_type 'I'
                            ' marks the movement as an issue.
                            Sql = Sql + "                      ?,"
                            Sql = Sql + "                        'I')"
                            Ocm.CommandText = Sql
                            Ocm.Parameters.Clear()
                            Dim prm As OleDbParameter
                            prm = New OleDbParameter("", OleDbType.VarChar)
                            prm.Value = .DeliverdTo.Trim
                            Ocm.Parameters.Add(prm)
                            ' Unlike the scanresult update, a zero-row result from this insert or
                            ' from the film update below does not abort the batch; only an
                            ' exception does.
                            Dim iCntHist As Integer = Ocm.ExecuteNonQuery()
                            Sql = "    UPDATE radiologyfilmdetl "
                            Sql = Sql + "     SET flc_issued = 'I'"
                            Sql = Sql + "   WHERE     BMC_SLNO = '" & .BmcSlno.Trim.Replace("'", "''") & "'"
                            Sql = Sql + "         AND BMC_CNT = '" & .BmcCnt.Trim.Replace("'", "''") & "'"
                            Sql = Sql + "         AND PD_CODE = '" & .PdCode.Trim.Replace("'", "''") & "'"
                            Sql = Sql + "         AND fl_CODE = '" & R("fl_CODE").ToString.Replace("'", "''") & "'"
                            Ocm.CommandText = Sql
                            Dim iCntRadFilmDet As Integer = Ocm.ExecuteNonQuery()
                        Next

                    End If
                End With
            Next


            ' The commit runs only after every item has gone through without an exception.
            trnx.Commit()
            Ocn.Close()
            SaveDeliveryOnPrinting = True
        Catch ex As Exception
            ' Rollback undoes every row written for the list so far. If Rollback itself throws,
            ' that exception leaves the method.
            trnx.Rollback()
            ' The log text reads HttpContext.Current.Request, so it assumes the call is made while
            ' a web request is being handled.
            Dim strErrorMessage As String = "Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name
            objAppSettings.SaveTextToFile(strErrorMessage, ex, "", "")
            SaveDeliveryOnPrinting = False
        Finally
            Ocm.Dispose()
            Ocn.Dispose()
        End Try
        ' The result was assigned to the function name in the Try or Catch, so this returns True
        ' or False.
        Return SaveDeliveryOnPrinting
    End Function


    ''' <summary>
    ''' CostCnt picks the measure, and both cases return EQ_NAME, EQALIAS and TESTCNT, grouped by
    ''' machine. "Cost" sums PDN_QTY*PDN_RATE over bill lines, and "Count" counts joined rows. Any
    ''' other CostCnt leaves Sql empty, so ExecuteReader throws and the method returns Nothing. Only
    ''' scans on equipment whose type has CATEGORY 'R' are included.
    ''' </summary>
    Public Function GetMachineWiseTestDashboard(MhCode As String, Type As String, CostCnt As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim dt As New DataTable
        Dim Sql As String = ""

        Try
            ocn.ConnectionString = objAppSettings.GetConnectionString
            ocn.Open()

            ocm.Connection = ocn
            Select Case CostCnt
                Case "Cost"
                    Sql = " SELECT EQ_NAME, EQALIAS, SUM (ACTAMT) TESTCNT "
                    Sql = Sql + "    FROM (SELECT SCANRESULT.PD_CODE, "
                    Sql = Sql + "                 EQUIPMENTS.EQ_NAME, "
                    Sql = Sql + "                 PRODESCRIPTION.PDC_DESC, "
                    Sql = Sql + "                 BILLMAST.BMD_DATE, "
                    ' In Oracle, SUBSTR with start 0 acts like start 1, so EQALIAS is the first 12
                    ' characters of the name. Grouping uses this alias as well as the full name.
                    Sql = Sql + "                 SUBSTR (EQUIPMENTS.EQ_NAME, 0, 12) EQALIAS, "
                    Sql = Sql + "                 (BILLDETL.PDN_QTY * BILLDETL.PDN_RATE) ACTAMT "
                    Sql = Sql + "            FROM SCANRESULT, "
                    Sql = Sql + "                 BILLMAST, "
                    Sql = Sql + "                 EQUIPMENTS, "
                    Sql = Sql + "                 PRODESCRIPTION, "
                    Sql = Sql + "                 EQUIPMENT_TYPES, "
                    ' BILLDETL is joined on both BMC_SLNO and PD_CODE, so each matching bill line
                    ' of a scan adds its own quantity times rate to the sum.
                    Sql = Sql + "                 BILLDETL "
                    Sql = Sql + "           WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    Sql = Sql + "                 AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
                    Sql = Sql + "                 AND SCANRESULT.PD_CODE = BILLDETL.PD_CODE "
                    Sql = Sql + "                 AND  SCANRESULT.SRC_EQCODE =  EQUIPMENTS.EQ_CODE "
                    Sql = Sql + "                 AND EQUIPMENTS.EQ_TYPE_CODE = "
                    Sql = Sql + "                        EQUIPMENT_TYPES.EQ_TYPE_CODE "
                    Sql = Sql + "                 AND EQUIPMENT_TYPES.CATEGORY = 'R' "
                    Sql = Sql + "                 AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
                    ' Type sets the lower bound. "D" starts at midnight today; "W" starts at
                    ' midnight seven days ago, so it covers eight calendar days including today.
                    ' "M" starts 30 days back, covering 31 days. Any other value adds no lower
                    ' bound, so all scans up to the end of today are included.
                    Select Case Type
                        Case "D"
                            Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE) "
                        Case "M"
                            Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE - 30) "
                        Case "W"
                            Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE - 7) "
                    End Select
                    ' TRUNC(SYSDATE)+1 is midnight tonight, so scans stamped later today are kept,
                    ' while scans with a future date are left out.
                    Sql = Sql + "                 AND  SCAN_DATE < TRUNC (SYSDATE)+1 "
                    ' NVL turns a NULL SCAN_ENTERED into 'N', so only scans explicitly flagged 'Y'
                    ' count.
                    Sql = Sql + "                 AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    Sql = Sql + "                 AND SRC_MHCODE = '" + Replace(MhCode, "'", "''") + "') TEMPTABLE "
                    Sql = Sql + "GROUP BY EQ_NAME, EQALIAS "
                ' This variant has no BILLDETL join, so each scanresult row that joins to one bill
                ' master and one procedure description counts once.
                Case "Count"
                    Sql = "   SELECT EQ_NAME, EQALIAS, COUNT (*) TESTCNT "
                    Sql = Sql + "    FROM (SELECT SCANRESULT.PD_CODE, "
                    Sql = Sql + "                 EQUIPMENTS.EQ_NAME, "
                    Sql = Sql + "                 PRODESCRIPTION.PDC_DESC, "
                    Sql = Sql + "                 BILLMAST.BMD_DATE, "
                    Sql = Sql + "                 SUBSTR (EQUIPMENTS.EQ_NAME, 0, 12) EQALIAS "
                    Sql = Sql + "            FROM SCANRESULT, "
                    Sql = Sql + "                 BILLMAST, "
                    Sql = Sql + "                 EQUIPMENTS, "
                    Sql = Sql + "                 PRODESCRIPTION, "
                    Sql = Sql + "                 EQUIPMENT_TYPES "
                    Sql = Sql + "            WHERE SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    Sql = Sql + "                 AND  SCANRESULT.SRC_EQCODE =  EQUIPMENTS.EQ_CODE "
                    Sql = Sql + "                 AND EQUIPMENTS.EQ_TYPE_CODE = "
                    Sql = Sql + "                        EQUIPMENT_TYPES.EQ_TYPE_CODE "
                    Sql = Sql + "                 AND EQUIPMENT_TYPES.CATEGORY = 'R' "
                    Sql = Sql + "                 AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
                    Select Case Type
                        Case "D"
                            Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE) "
                        Case "M"
                            Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE - 30) "
                        Case "W"
                            Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE - 7) "
                    End Select
                    Sql = Sql + "                 AND SCAN_DATE < TRUNC (SYSDATE)+1 "
                    Sql = Sql + "                 AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    Sql = Sql + "                 AND SRC_MHCODE = '" + Replace(MhCode, "'", "''") + "') TEMPTABLE "
                    Sql = Sql + "GROUP BY EQ_NAME, EQALIAS "
            End Select


            ocm.CommandText = Sql


            ' Load takes the reader's column names as the table's columns, so callers read
            ' EQ_NAME, EQALIAS and TESTCNT.
            Using ODr As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(ODr)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            Dim strErrorMessage As String = "Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name
            objAppSettings.SaveTextToFile(strErrorMessage, ex, "", "")
            ' On failure callers get Nothing rather than an empty table, so they must test for
            ' Nothing before binding.
            Return Nothing
        Finally
            ocn.Close()
            ocm.Dispose()
            ocn.Dispose()
            objAppSettings = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Counts entered radiology scans per equipment type, using the same joins, time windows and
    ''' machine filter as the "Count" branch of the machine-wise dashboard. There is no cost option,
    ''' so TESTCNT is always a row count.
    ''' </summary>
    Public Function GetCategoryWiseTestDashboard(MhCode As String, Type As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim dt As New DataTable
        Dim Sql As String = ""

        Try
            ocn.ConnectionString = objAppSettings.GetConnectionString
            ocn.Open()

            ocm.Connection = ocn
            Sql = "  SELECT EQ_TYPE, EQALIAS, COUNT (*) TESTCNT "
            Sql = Sql + "    FROM (SELECT SCANRESULT.PD_CODE, "
            Sql = Sql + "                 EQUIPMENT_TYPES.EQ_TYPE, "
            Sql = Sql + "                 PRODESCRIPTION.PDC_DESC, "
            Sql = Sql + "                 BILLMAST.BMD_DATE, "
            ' EQALIAS is the first 12 characters of the equipment type name; the query groups on
            ' it together with EQ_TYPE.
            Sql = Sql + "                 SUBSTR (EQUIPMENT_TYPES.EQ_TYPE, 0, 12) EQALIAS "
            Sql = Sql + "            FROM SCANRESULT, "
            Sql = Sql + "                 BILLMAST, "
            Sql = Sql + "                 EQUIPMENTS, "
            Sql = Sql + "                 PRODESCRIPTION, "
            Sql = Sql + "                 EQUIPMENT_TYPES "
            Sql = Sql + "           WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            Sql = Sql + "                 AND SCANRESULT.SRC_EQCODE = EQUIPMENTS.EQ_CODE "
            Sql = Sql + "                 AND EQUIPMENTS.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE "
            Sql = Sql + "                 AND EQUIPMENT_TYPES.CATEGORY = 'R' "
            Sql = Sql + "                 AND SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
            ' Same windows as the machine-wise dashboard: D is today, W is eight calendar days, M
            ' is 31. Any other code gives no lower bound.
            Select Case Type
                Case "D"
                    Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE) "
                Case "M"
                    Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE - 30) "
                Case "W"
                    Sql = Sql + "                 AND SCAN_DATE >= TRUNC (SYSDATE - 7) "
            End Select
            Sql = Sql + "                 AND SCAN_DATE < TRUNC (SYSDATE)+1"
            Sql = Sql + "                 AND NVL (SCAN_ENTERED, 'N') = 'Y' "
            Sql = Sql + "                 AND SRC_MHCODE = '" + Replace(MhCode, "'", "''") + "') TEMPTABLE "
            Sql = Sql + "GROUP BY EQ_TYPE, EQALIAS "

            ocm.CommandText = Sql


            Using ODr As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(ODr)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            Dim strErrorMessage As String = "Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name
            objAppSettings.SaveTextToFile(strErrorMessage, ex, "", "")
            ' Returns Nothing on any error; the connection is closed and disposed in Finally
            ' either way.
            Return Nothing
        Finally
            ocn.Close()
            ocm.Dispose()
            ocn.Dispose()
            objAppSettings = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns at most five doctors, ranked by either billed amount ("Cost") or scan count
    ''' ("Count"), with names prefixed "Dr.". Doctors are matched through SRC_RADDOCODE, but rows
    ''' are grouped by DOC_NAME, so two doctors with the same name share one row. This query has no
    ''' equipment-category join, so scans on any equipment are included. Any other CostCnt leaves
    ''' Sql empty and returns Nothing.
    ''' </summary>
    Public Function GetTopRadiologistsDashboard(MhCode As String, Type As String, CostCnt As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocm As New OleDbCommand
        Dim dt As New DataTable
        Dim Sql As String = ""

        Try
            ocn.ConnectionString = objAppSettings.GetConnectionString
            ocn.Open()

            ocm.Connection = ocn
            Select Case CostCnt
                Case "Cost"
                    ' The outer query returns only DOC_NAME and TESTCNT, so EQALIAS exists only
                    ' for grouping.
                    Sql = "  SELECT ('Dr.' || DOC_NAME) DOC_NAME, TESTCNT "
                    Sql = Sql + "  FROM (  SELECT DOC_NAME, EQALIAS, SUM (ACTAMT) TESTCNT "
                    Sql = Sql + "            FROM (SELECT SCANRESULT.PD_CODE, "
                    Sql = Sql + "                         DOCTOR.DOC_NAME, "
                    Sql = Sql + "                         BILLMAST.BMD_DATE, "
                    Sql = Sql + "                         SUBSTR (DOCTOR.DOC_NAME, 0, 12) EQALIAS, "
                    ' The amount is quantity times rate for each BILLDETL line matched on bill
                    ' number and procedure code, summed per doctor.
                    Sql = Sql + "                          (BILLDETL.PDN_QTY * BILLDETL.PDN_RATE) ACTAMT "
                    Sql = Sql + "                    FROM SCANRESULT, BILLMAST, DOCTOR,BILLDETL "
                    Sql = Sql + "                   WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    Sql = Sql + "                         AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
                    Sql = Sql + "                         AND SCANRESULT.PD_CODE = BILLDETL.PD_CODE "
                    Sql = Sql + "                         AND SCANRESULT.SRC_RADDOCODE = DOCTOR.DO_CODE "
                    Select Case Type
                        Case "D"
                            Sql = Sql + "                         AND SCAN_DATE >= TRUNC (SYSDATE) "
                        Case "M"
                            Sql = Sql + "                         AND SCAN_DATE >= TRUNC (SYSDATE - 30) "
                        Case "W"
                            Sql = Sql + "                         AND SCAN_DATE >= TRUNC (SYSDATE - 7) "
                    End Select
                    Sql = Sql + "                         AND SCAN_DATE < TRUNC (SYSDATE)+1 "
                    Sql = Sql + "                         AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    Sql = Sql + "                         AND SRC_MHCODE = '" + Replace(MhCode, "'", "''") + "') TEMPTABLE "
                    Sql = Sql + "        GROUP BY DOC_NAME, EQALIAS "
                    ' The sort happens in the inner query so that ROWNUM, applied outside it,
                    ' keeps the five highest totals. Ties at fifth place are cut by row order, and
                    ' fewer than five doctors simply gives fewer rows.
                    Sql = Sql + "        ORDER BY TESTCNT DESC) "
                    ' ROWNUM <= 5 is evaluated after the inner ORDER BY has ranked the groups. In
                    ' the same query level, it would pick five arbitrary rows before sorting.
                    Sql = Sql + " WHERE ROWNUM <= 5 "
                Case "Count"
                    Sql = " SELECT ('Dr.' || DOC_NAME) DOC_NAME, TESTCNT "
                    Sql = Sql + "  FROM (  SELECT DOC_NAME, EQALIAS, COUNT (*) TESTCNT "
                    Sql = Sql + "            FROM (SELECT SCANRESULT.PD_CODE, "
                    Sql = Sql + "                         DOCTOR.DOC_NAME, "
                    Sql = Sql + "                         BILLMAST.BMD_DATE, "
                    Sql = Sql + "                         SUBSTR (DOCTOR.DOC_NAME, 0, 12) EQALIAS "
                    Sql = Sql + "                    FROM SCANRESULT, BILLMAST, DOCTOR "
                    Sql = Sql + "                   WHERE     SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                    Sql = Sql + "                         AND SCANRESULT.SRC_RADDOCODE = DOCTOR.DO_CODE "
                    ' Window codes as in the other dashboards. An unknown Type drops the lower
                    ' bound, so the ranking covers all scans up to the end of today.
                    Select Case Type
                        Case "D"
                            Sql = Sql + "                         AND SCAN_DATE >= TRUNC (SYSDATE) "
                        Case "M"
                            Sql = Sql + "                         AND SCAN_DATE >= TRUNC (SYSDATE - 30) "
                        Case "W"
                            Sql = Sql + "                         AND SCAN_DATE >= TRUNC (SYSDATE - 7) "
                    End Select
                    Sql = Sql + "                         AND SCAN_DATE < TRUNC (SYSDATE)+1 "
                    Sql = Sql + "                         AND NVL (SCAN_ENTERED, 'N') = 'Y' "
                    Sql = Sql + "                         AND SRC_MHCODE = '" + Replace(MhCode, "'", "''") + "') TEMPTABLE "
                    Sql = Sql + "        GROUP BY DOC_NAME, EQALIAS "
                    Sql = Sql + "        ORDER BY TESTCNT DESC) "
                    Sql = Sql + " WHERE ROWNUM <= 5 "

            End Select


            ocm.CommandText = Sql


            ' The returned table has columns DOC_NAME (already prefixed with "Dr.") and TESTCNT,
            ' in descending TESTCNT order.
            Using ODr As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(ODr)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            Dim strErrorMessage As String = "Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name
            objAppSettings.SaveTextToFile(strErrorMessage, ex, "", "")
            Return Nothing
        Finally
            ocn.Close()
            ocm.Dispose()
            ocn.Dispose()
            objAppSettings = Nothing

        End Try
    End Function


End Class
