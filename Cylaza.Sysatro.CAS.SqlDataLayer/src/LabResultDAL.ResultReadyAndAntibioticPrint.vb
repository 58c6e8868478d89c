' Data-access methods for lab and radiology result screens and antibiotic sensitivity printing.
' Each method creates its own AppSettings, opens a new OLE DB connection from its connection
' string and runs one SQL statement written with Oracle functions such as NVL, DECODE, ROWNUM and
' (+) outer joins. Query methods load every returned row into a new DataTable. The delete method
' reports whether any row was removed. On any exception, each method logs through SaveTextToFile
' and returns Nothing (or False for the delete), so callers must tell an empty table apart from a
' failed call. The methods share no state and can be called in any order.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
Imports System.Reflection

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns today's lab rows (FRM 'LB') and radiology scan rows (FRM 'RD') for one patient. A
    ''' row counts as today's when its check date is today, or, if it has no check date, when its
    ''' entry date is today. STATUS is a readable label built in SQL, so callers need not decode the
    ''' flag columns.
    ''' </summary>
    Public Function GetResultReadyLabRad(ByVal PTNO As String) As DataTable
        ' Supplies the connection string and the error log for this call only.
        Dim appsetting As New AppSettings()

        Dim tmpDataTable As DataTable
        Dim tmpOleDbCommand As OleDbCommand
        Dim tmpOleDbConnection As New OleDbConnection
        tmpOleDbCommand = New OleDbCommand
        Dim ssql As String = ""

        Dim retDataTable As New DataTable
        Try

            With tmpOleDbConnection

                .ConnectionString = appsetting.GetConnectionString
                .Open()
            End With

            tmpOleDbCommand.Connection = tmpOleDbConnection

            ssql = ssql & " SELECT DISTINCT Testresult.pt_no PT_NO, "
            ssql = ssql & "   NVL(Testresult.Tsc_Entered,'N') ENTERED, "
            ssql = ssql & "   TRUNC(TestResult.TSD_ENTDATE) ENTEREDDATE, "
            ssql = ssql & "   NVL(Testresult.Tsc_Checked,'N') CHECKED, "
            ssql = ssql & "   TRUNC(Testresult.Tsd_Checkdate) CHECKEDDATE, "
            ssql = ssql & "   Testresult.Pd_Code PDCODE, "
            ssql = ssql & "   Testresult.Bmc_Slno BMC_SLNO, "
            ssql = ssql & "   Prodescription.Pdc_Desc PROC, "
            ' Lab status rules, checked date first. For example, no check date, an entry date and
            ' Tsc_Entered 'J' gives 'Machine Entered'. A check date with Tsc_Checked 'P' gives
            ' 'Provisional'. Any Tsc_Checked code other than Y, P or F gives 'Not Verified'.
            ssql = ssql & "   CASE "
            ssql = ssql & "     WHEN TestResult.Tsd_Checkdate IS NULL "
            ssql = ssql & "     THEN "
            ssql = ssql & "       CASE "
            ssql = ssql & "         WHEN TestResult.TSD_ENTDATE IS NULL "
            ssql = ssql & "         THEN 'Not Entered' "
            ssql = ssql & "         ELSE DECODE(TestResult.Tsc_Entered,'Y','Entered','J','Machine Entered','Not Entered') "
            ssql = ssql & "       END "
            ssql = ssql & "     ELSE DECODE(Testresult.Tsc_Checked,'Y','Verified','P','Provisional','F','First Verification','Not Verified') "
            ssql = ssql & "   END STATUS, "
            ssql = ssql & "   'LB' FRM "
            ssql = ssql & " FROM testresult, "
            ssql = ssql & "   prodescription "
            ' The description is joined through the sub-code TSC_PDCODESUB, so PROC can describe a
            ' different procedure than the PDCODE column shows.
            ssql = ssql & " WHERE TESTRESULT.TSC_PDCODESUB                                          = Prodescription.Pd_Code "
            ' NVL lets the check date override the entry date. A result entered yesterday and
            ' checked today is included. A result entered today but checked yesterday is excluded.
            ' Rows with neither date give NULL here and never match.
            ssql = ssql & " AND NVL(TRUNC(TestResult.Tsd_Checkdate),TRUNC(TestResult.TSD_ENTDATE)) = trunc(SYSDATE) "
            ssql = ssql + " AND Testresult.Pt_No      = ?"
            ' UNION ALL keeps both branches' rows even when they coincide. DISTINCT only removes
            ' duplicates inside each branch. Column names come from the first branch.
            ssql = ssql & " UNION ALL "
            ssql = ssql & " SELECT DISTINCT Scanresult.Pt_No PT_NO, "
            ' Unlike the lab branch, these flags have no NVL, so ENTERED and CHECKED can be NULL
            ' for scan rows instead of 'N'.
            ssql = ssql & "   Scanresult.Scan_Entered ENTERED, "
            ssql = ssql & "   TRUNC(SCANRESULT.SCAN_ENTDATE) ENTEREDDATE, "
            ssql = ssql & "   Scanresult.Scan_Checked CHECKED, "
            ssql = ssql & "   TRUNC(Scanresult.Scan_Checkeddate) CHECKEDDATE, "
            ssql = ssql & "   Scanresult.Pd_Code PDCODE, "
            ssql = ssql & "   Scanresult.Bmc_Slno BMC_SLNO, "
            ssql = ssql & "   Prodescription.Pdc_Desc PROC, "
            ssql = ssql & "   CASE "
            ssql = ssql & "     WHEN Scanresult.Scan_Checkeddate IS NULL "
            ssql = ssql & "     THEN "
            ssql = ssql & "       CASE "
            ssql = ssql & "         WHEN SCANRESULT.SCAN_ENTDATE IS NULL "
            ssql = ssql & "         THEN 'Not Entered' "
            ssql = ssql & "         ELSE 'Entered' "
            ssql = ssql & "       END "
            ' Any non-null scan check date counts as 'Verified', whatever Scan_Checked holds.
            ssql = ssql & "     ELSE 'Verified' "
            ssql = ssql & "   END STATUS, "
            ssql = ssql & "   'RD' FRM "
            ssql = ssql & " FROM scanresult, "
            ssql = ssql & "   prodescription "
            ssql = ssql & " WHERE Prodescription.Pd_Code                                                =Scanresult.Pd_Code "
            ' Only scans without a sub-code are listed, and they are described through their own
            ' Pd_Code.
            ssql = ssql & " AND scanresult.tsc_pdcodesub                                               IS NULL "
            ssql = ssql & " AND NVL(TRUNC(Scanresult.Scan_Checkeddate),TRUNC(SCANRESULT.SCAN_ENTDATE)) = trunc(SYSDATE)"
            ssql = ssql + " AND Scanresult.Pt_No       = ? "
            ' OLE DB binds '?' markers by position, so the patient number is added once for each
            ' branch, in the order the markers appear in the text.
            tmpOleDbCommand.Parameters.AddWithValue("?", PTNO.Trim)
            tmpOleDbCommand.Parameters.AddWithValue("?", PTNO.Trim)
            tmpOleDbCommand.CommandText = ssql

            ' The reader is closed by Using before Finally disposes the connection.
            Using dataReader As OleDbDataReader = tmpOleDbCommand.ExecuteReader
                retDataTable.Load(dataReader)
            End Using

            tmpDataTable = retDataTable
            Return tmpDataTable

        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run inside a web request. The same pattern repeats in every method below.
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            ' Finally runs after both the Return in Try and the Return in Catch, so the connection
            ' is released on every path.
            tmpOleDbConnection.Dispose()
            tmpOleDbCommand.Dispose()
        End Try

    End Function

    Public Function GetLastLabResultDetl(ByVal PTNO As String) As DataTable
        Dim appsetting As New AppSettings()

        Dim tmpDataTable As DataTable
        Dim tmpOleDbCommand As OleDbCommand
        Dim tmpOleDbConnection As New OleDbConnection
        tmpOleDbCommand = New OleDbCommand
        Dim ssql As String = ""

        Dim retDataTable As New DataTable
        Try

            With tmpOleDbConnection

                .ConnectionString = appsetting.GetConnectionString
                .Open()
            End With

            tmpOleDbCommand.Connection = tmpOleDbConnection

            ' The WITH clause sits inside an inline view, so the whole statement is read as a
            ' single SELECT * query.
            ssql = ssql & "SELECT * FROM ( "
            ssql = ssql & " WITH visitslno AS "
            ssql = ssql & "  (SELECT vsc_slno "
            ssql = ssql & "  FROM "
            ' Sorting happens in the inner query and ROWNUM=1 is applied outside it, which picks
            ' the latest VSD_DATE. Applying ROWNUM in the same query as ORDER BY would cut the
            ' rows before sorting. If two visits share the latest date, either one may be chosen.
            ssql = ssql & "    (SELECT vsc_slno "
            ssql = ssql & "    FROM VISITKEY "
            ssql = ssql & "    WHERE pt_no= ? "
            ssql = ssql & "    ORDER BY vsd_date DESC "
            ssql = ssql & "    ) "
            ssql = ssql & "  WHERE rownum=1 "
            ssql = ssql & "  ), "
            ' Lists every bill line (procedure, bill serial, line count) across all bills raised
            ' for that single visit.
            ssql = ssql & "  billdata AS "
            ssql = ssql & "  (SELECT Billdetl.Pd_Code, "
            ssql = ssql & "    billdetl.bmc_slno, "
            ssql = ssql & "    billdetl.bmc_cnt "
            ssql = ssql & "  FROM billmast, "
            ssql = ssql & "    visitslno, "
            ssql = ssql & "    billdetl "
            ssql = ssql & "  WHERE billmast.vsc_slno= visitslno.vsc_slno "
            ssql = ssql & "  AND billdetl.bmc_slno  = billmast.bmc_slno "
            ssql = ssql & "  ) "
            ssql = ssql & "SELECT testresult.*, "
            ssql = ssql & "  prodescription.pdc_desc "
            ssql = ssql & "FROM testresult, "
            ssql = ssql & "  billdata, "
            ssql = ssql & "  prodescription "
            ' Matching on bill serial, procedure code and BMC_CNT ties each result to one exact
            ' bill line, not just to the bill.
            ssql = ssql & "WHERE testresult.bmc_slno       = Billdata.Bmc_Slno "
            ssql = ssql & "AND testresult.pd_code          = Billdata.Pd_Code "
            ssql = ssql & "AND testresult.bmc_cnt          = Billdata.Bmc_Cnt "
            ssql = ssql & "AND testresult.pdc_testreptype IN('N','X','I') "
            ' This is an inner join on the sub-code, so results whose TSC_PDCODESUB has no
            ' PRODESCRIPTION row are dropped.
            ssql = ssql & "AND prodescription.pd_code      = testresult.tsc_pdcodesub "
            ssql = ssql & " ) "

            ' This is the only marker; it sits inside the visitslno subquery.
            tmpOleDbCommand.Parameters.AddWithValue("?", PTNO.Trim)
            tmpOleDbCommand.CommandText = ssql

            Using dataReader As OleDbDataReader = tmpOleDbCommand.ExecuteReader
                retDataTable.Load(dataReader)
            End Using

            tmpDataTable = retDataTable
            Return tmpDataTable

        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            tmpOleDbConnection.Dispose()
            tmpOleDbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the PATIENTFILES rows matching both ids. Returns True when at least one row went,
    ''' and False when nothing matched or an error was logged.
    ''' </summary>
    Public Function DeleteFileFromPatientFiles(ByVal sPhySlno As String, ByVal sPfID As String) As Boolean
        Dim appsetting As New AppSettings()

        Dim tmpDataTable As DataTable
        Dim tmpOleDbCommand As OleDbCommand
        Dim tmpOleDbConnection As New OleDbConnection
        tmpOleDbCommand = New OleDbCommand

        Dim retDataTable As New DataTable
        Dim sSql As String = ""
        Dim sRet As String = ""
        Try

            With tmpOleDbConnection

                .ConnectionString = appsetting.GetConnectionString
                .Open()
            End With

            tmpOleDbCommand.Connection = tmpOleDbConnection

            ' Val keeps only the leading numeric part and skips blanks. "12abc" becomes 12, and
            ' "abc" or an empty string becomes 0, which then matches id 0. The number is written
            ' into the SQL text rather than bound as a parameter.
            sSql = "  DELETE FROM  PATIENTFILES WHERE PFID =" & Val(sPfID.Trim) & " AND PHY_SLNO=" & Val(sPhySlno.Trim) & " "

            tmpOleDbCommand.CommandText = sSql

            ' ExecuteNonQuery gives the affected row count. Several matching rows still return
            ' True.
            Dim iRows As Integer = tmpOleDbCommand.ExecuteNonQuery()
            If iRows > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally

            tmpOleDbCommand.Dispose()
            tmpOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the bill's doctor name prefixed with 'Dr.' and the patient's PTC_SERVNO. PATIENT is
    ''' outer joined (+), so a bill with no matching patient still returns a row with a NULL service
    ''' number. A bill whose DO_CODE has no DOCTOR row returns no row at all.
    ''' </summary>
    Public Function GetDocNameForBill(ByVal BmcSlno As String) As DataTable
        Dim appsetting As New AppSettings()

        Dim tmpDataTable As DataTable
        Dim tmpOleDbCommand As OleDbCommand
        Dim tmpOleDbConnection As New OleDbConnection
        tmpOleDbCommand = New OleDbCommand
        Dim ssql As String = ""

        Dim retDataTable As New DataTable
        Try

            With tmpOleDbConnection

                .ConnectionString = appsetting.GetConnectionString
                .Open()
            End With

            tmpOleDbCommand.Connection = tmpOleDbConnection


            ssql = " SELECT ('Dr.'||Doctor.DOC_NAME) DOC_NAME,PATIENT.PTC_SERVNO from DOCTOR,BILLMAST,PATIENT WHERE BILLMAST.DO_CODE = DOCTOR.DO_CODE AND BILLMAST.PT_NO = PATIENT.PT_NO(+) AND BILLMAST.BMC_SLNO= ? "
            ' Appending "" turns Nothing into an empty string. This value is not trimmed, unlike
            ' the patient number in the methods above.
            tmpOleDbCommand.Parameters.AddWithValue("?", BmcSlno & "")

            tmpOleDbCommand.CommandText = ssql

            Using dataReader As OleDbDataReader = tmpOleDbCommand.ExecuteReader
                retDataTable.Load(dataReader)
            End Using

            tmpDataTable = retDataTable
            Return tmpDataTable

        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            tmpOleDbConnection.Dispose()
            tmpOleDbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up NRC_ABPANSTATUS in IMMUNOLOGYNORMVALUE for a procedure code and a chosen value
    ''' description. An unknown pair gives an empty table. Because both arguments are trimmed,
    ''' passing Nothing throws inside Try, is logged, and the method returns Nothing.
    ''' </summary>
    Public Function LoadPanicNormVal(ByVal pdcode As String, ByVal selval As String) As DataTable
        Dim appsetting As New AppSettings()
        Dim tmpDataTable As DataTable
        Dim tmpOleDbCommand As OleDbCommand
        Dim tmpOleDbConnection As New OleDbConnection
        tmpOleDbCommand = New OleDbCommand
        Dim retDataTable As New DataTable
        Dim sSql As String = ""
        Try
            tmpOleDbConnection.ConnectionString = appsetting.GetConnectionString()
            tmpOleDbCommand.Connection = tmpOleDbConnection
            tmpOleDbConnection.Open()
            ' The markers bind in order: procedure code first, then description.
            sSql = "select NRC_ABPANSTATUS FROM IMMUNOLOGYNORMVALUE WHERE PD_CODE= ? and NVL_DESC= ?"
            tmpOleDbCommand.Parameters.AddWithValue("?", pdcode.Trim)
            tmpOleDbCommand.Parameters.AddWithValue("?", selval.Trim)
            tmpOleDbCommand.CommandText = sSql
            Using dataReader As OleDbDataReader = tmpOleDbCommand.ExecuteReader()
                retDataTable.Load(dataReader)
            End Using
            tmpDataTable = retDataTable
            Return tmpDataTable

        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            tmpOleDbConnection.Dispose()
            tmpOleDbCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the single column MHC_MICRONORMALVALUE for one hospital code. It reads 'N' when the
    ''' stored value is NULL. An unknown code gives an empty table rather than an 'N' row.
    ''' </summary>
    Public Function GetMultiHospParameters(ByVal MhCode As String) As DataTable
        Dim appsetting As New AppSettings()

        Dim tmpDataTable As DataTable
        Dim tmpOleDbCommand As OleDbCommand
        Dim tmpOleDbConnection As New OleDbConnection
        tmpOleDbCommand = New OleDbCommand
        Dim ssql As String = ""

        Dim retDataTable As New DataTable
        Try

            With tmpOleDbConnection
                .ConnectionString = appsetting.GetConnectionString
                tmpOleDbCommand.Connection = tmpOleDbConnection
                .Open()
            End With


            ssql = "SELECT NVL(MHC_MICRONORMALVALUE,'N') MHC_MICRONORMALVALUE FROM MULTIHOSPITAL WHERE MH_CODE= ?"
            tmpOleDbCommand.Parameters.AddWithValue("?", MhCode & "")
            tmpOleDbCommand.CommandText = ssql

            Using dataReader As OleDbDataReader = tmpOleDbCommand.ExecuteReader
                retDataTable.Load(dataReader)
            End Using
            tmpDataTable = retDataTable
            Return tmpDataTable

        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            tmpOleDbConnection.Dispose()
            tmpOleDbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds the antibiotic sensitivity rows for one micro record. The record can name up to four
    ''' organisms (OR_CODE1..OR_CODE4), each with its own numbered sensitivity, zone and MIC columns
    ''' in MICRODETL. One SELECT per organism slot is combined with UNION, and only antibiotics with
    ''' a non-null sensitivity for that slot are included.
    ''' </summary>
    Public Function GetAntiBioticsPrintModified(ByVal MrcSlno As String, Optional ByVal showantibiotic As Char = "N") As DataTable
        Dim appsetting As New AppSettings()

        Dim tmpDataTable As DataTable
        Dim tmpOleDbCommand As OleDbCommand
        Dim tmpOleDbConnection As New OleDbConnection
        tmpOleDbCommand = New OleDbCommand
        Dim ssql As String = ""

        Dim retDataTable As New DataTable
        Try

            With tmpOleDbConnection

                .ConnectionString = appsetting.GetConnectionString
                tmpOleDbCommand.Connection = tmpOleDbConnection

                .Open()
            End With


            ssql = " SELECT "
            ssql = ssql & "  MICRODETL.AN_CODE, "
            ssql = ssql & "  ANC_DESC, "
            ssql = ssql & "  ANN_ORDER, "
            ssql = ssql & "  MICRODETL.MRC_SEN1, "
            ssql = ssql & "  MICRODETL.MRN_ZONE1,"
            ssql = ssql & "  MICRODETL.MRC_MIC1, "
            ssql = ssql & "  ANC_MINIMUM, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_SENSRANGE, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_MODERANGE, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_RESIRANGE, "
            ssql = ssql & "  ORGANISM.ORC_DESC, "
            ssql = ssql & "  ORGANISM.OR_CODE "
            ssql = ssql & "FROM "
            ssql = ssql & "  MICRODETL, "
            ssql = ssql & "  ANTIBIOTICS, "
            ssql = ssql & "  MICROMAST, "
            ssql = ssql & "  ORGANISM, "
            ssql = ssql & "  ORGANISMGROUP , "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP "
            ssql = ssql & "WHERE "
            ssql = ssql & "  MICROMAST.MRC_SLNO      = MICRODETL.MRC_SLNO "
            ssql = ssql & "AND ANTIBIOTICS.AN_CODE   = MICRODETL.AN_CODE "
            ssql = ssql & "AND MICROMAST.OR_CODE1    = ORGANISM.OR_CODE "
            ' The organism-group joins are outer (+). However, the AN_CODE condition on
            ' ANTIOBIOTICS_ORGANGROUP has no (+), so a row appears only when a range entry exists
            ' for that antibiotic.
            ssql = ssql & "AND ORGANISM.OG_CODE      = ORGANISMGROUP.OG_CODE(+) "
            ssql = ssql & "AND ORGANISMGROUP.OG_CODE = ANTIOBIOTICS_ORGANGROUP.OG_CODE(+) "
            ssql = ssql & "AND ANTIBIOTICS.AN_CODE   = ANTIOBIOTICS_ORGANGROUP.AN_CODE "
            ssql = ssql & "AND MICROMAST.MRC_SLNO    = ? "
            ' Each parameter is added right after its '?' is appended, keeping the positional
            ' order. All four carry the same serial, so reordering the slots must keep the adds
            ' aligned with the markers.
            tmpOleDbCommand.Parameters.AddWithValue("?", "" & MrcSlno)
            ssql = ssql & "AND MICRODETL.MRC_SEN1 IS NOT NULL "
            ' With the default "N", antibiotics flagged hidden for this slot are left out. Any
            ' other value, such as "Y", includes them. Slot 1 uses MRC_HIDEINPRINT, and slots 2 to
            ' 4 use MRC_HIDEINPRINT2 to MRC_HIDEINPRINT4.
            If showantibiotic = "N" Then
                ssql = ssql & "AND nvl(MICRODETL.MRC_HIDEINPRINT,'N')='N' "
            End If
            ' UNION, not UNION ALL, drops identical rows across slots. The same antibiotic,
            ' organism, sensitivity, zone and MIC in slots 1 and 2 yields one row. Column names
            ' come from this first SELECT, so slot 2 to 4 values also appear under MRC_SEN1,
            ' MRN_ZONE1 and MRC_MIC1.
            ssql = ssql & "UNION "
            ssql = ssql & "SELECT "
            ssql = ssql & "  MICRODETL.AN_CODE, "
            ssql = ssql & "  ANC_DESC, "
            ssql = ssql & "  ANN_ORDER, "
            ssql = ssql & "  MICRODETL.MRC_SEN2, "
            ssql = ssql & "  MICRODETL.MRN_ZONE2, "
            ssql = ssql & "  MICRODETL.MRC_MIC2, "
            ssql = ssql & "  ANC_MINIMUM, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_SENSRANGE, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_MODERANGE, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_RESIRANGE, "
            ssql = ssql & "  ORGANISM.ORC_DESC, "
            ssql = ssql & "  ORGANISM.OR_CODE "
            ssql = ssql & "FROM "
            ssql = ssql & "  MICRODETL, "
            ssql = ssql & "  ANTIBIOTICS, "
            ssql = ssql & "  MICROMAST, "
            ssql = ssql & "  ORGANISM, "
            ssql = ssql & "  ORGANISMGROUP , "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP "
            ssql = ssql & "WHERE "
            ssql = ssql & "  MICROMAST.MRC_SLNO      = MICRODETL.MRC_SLNO "
            ssql = ssql & "AND ANTIBIOTICS.AN_CODE   = MICRODETL.AN_CODE "
            ssql = ssql & "AND MICROMAST.OR_CODE2    = ORGANISM.OR_CODE "
            ssql = ssql & "AND ORGANISM.OG_CODE      = ORGANISMGROUP.OG_CODE(+) "
            ssql = ssql & "AND ORGANISMGROUP.OG_CODE = ANTIOBIOTICS_ORGANGROUP.OG_CODE(+) "
            ssql = ssql & "AND ANTIBIOTICS.AN_CODE   = ANTIOBIOTICS_ORGANGROUP.AN_CODE "
            ssql = ssql & "AND MICROMAST.MRC_SLNO    = ? "
            tmpOleDbCommand.Parameters.AddWithValue("?", "" & MrcSlno)
            ssql = ssql & "AND MICRODETL.MRC_SEN2 IS NOT NULL "
            If showantibiotic = "N" Then
                ssql = ssql & " AND nvl(MICRODETL.MRC_HIDEINPRINT2,'N')='N' "
            End If
            ssql = ssql & "UNION "
            ssql = ssql & "SELECT "
            ssql = ssql & "  MICRODETL.AN_CODE, "
            ssql = ssql & "  ANC_DESC, "
            ssql = ssql & "  ANN_ORDER, "
            ssql = ssql & "  MICRODETL.MRC_SEN3, "
            ssql = ssql & "  MICRODETL.MRN_ZONE3, "
            ssql = ssql & "  MICRODETL.MRC_MIC3, "
            ssql = ssql & "  ANC_MINIMUM, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_SENSRANGE, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_MODERANGE, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_RESIRANGE, "
            ssql = ssql & "  ORGANISM.ORC_DESC, "
            ssql = ssql & "  ORGANISM.OR_CODE "
            ssql = ssql & "FROM "
            ssql = ssql & "  MICRODETL, "
            ssql = ssql & "  ANTIBIOTICS, "
            ssql = ssql & "  MICROMAST, "
            ssql = ssql & "  ORGANISM, "
            ssql = ssql & "  ORGANISMGROUP , "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP "
            ssql = ssql & "WHERE "
            ssql = ssql & "  MICROMAST.MRC_SLNO      = MICRODETL.MRC_SLNO "
            ssql = ssql & "AND ANTIBIOTICS.AN_CODE   = MICRODETL.AN_CODE "
            ssql = ssql & "AND MICROMAST.OR_CODE3    = ORGANISM.OR_CODE "
            ssql = ssql & "AND ORGANISM.OG_CODE      = ORGANISMGROUP.OG_CODE(+) "
            ssql = ssql & "AND ORGANISMGROUP.OG_CODE = ANTIOBIOTICS_ORGANGROUP.OG_CODE(+) "
            ssql = ssql & "AND ANTIBIOTICS.AN_CODE   = ANTIOBIOTICS_ORGANGROUP.AN_CODE "
            ssql = ssql & "AND MICROMAST.MRC_SLNO    = ? "
            tmpOleDbCommand.Parameters.AddWithValue("?", "" & MrcSlno)
            ssql = ssql & "AND MICRODETL.MRC_SEN3 IS NOT NULL "
            If showantibiotic = "N" Then
                ssql = ssql & "and nvl(MICRODETL.MRC_HIDEINPRINT3,'N')='N'  "
            End If
            ssql = ssql & "UNION "
            ssql = ssql & "SELECT "
            ssql = ssql & "  MICRODETL.AN_CODE, "
            ssql = ssql & "  ANC_DESC, "
            ssql = ssql & "  ANN_ORDER, "
            ssql = ssql & "  MICRODETL.MRC_SEN4, "
            ssql = ssql & "  MICRODETL.MRN_ZONE4, "
            ssql = ssql & "  MICRODETL.MRC_MIC4, "
            ssql = ssql & "  ANC_MINIMUM, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_SENSRANGE, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_MODERANGE, "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP.AOC_RESIRANGE, "
            ssql = ssql & "  ORGANISM.ORC_DESC, "
            ssql = ssql & "  ORGANISM.OR_CODE "
            ssql = ssql & "FROM "
            ssql = ssql & "  MICRODETL, "
            ssql = ssql & "  ANTIBIOTICS, "
            ssql = ssql & "  MICROMAST, "
            ssql = ssql & "  ORGANISM, "
            ssql = ssql & "  ORGANISMGROUP , "
            ssql = ssql & "  ANTIOBIOTICS_ORGANGROUP "
            ssql = ssql & "WHERE "
            ssql = ssql & "  MICROMAST.MRC_SLNO      = MICRODETL.MRC_SLNO "
            ssql = ssql & "AND ANTIBIOTICS.AN_CODE   = MICRODETL.AN_CODE "
            ssql = ssql & "AND MICROMAST.OR_CODE4    = ORGANISM.OR_CODE "
            ssql = ssql & "AND ORGANISM.OG_CODE      = ORGANISMGROUP.OG_CODE(+) "
            ssql = ssql & "AND ORGANISMGROUP.OG_CODE = ANTIOBIOTICS_ORGANGROUP.OG_CODE(+) "
            ssql = ssql & "AND ANTIBIOTICS.AN_CODE   = ANTIOBIOTICS_ORGANGROUP.AN_CODE "
            ssql = ssql & "AND MICROMAST.MRC_SLNO    = ? "
            tmpOleDbCommand.Parameters.AddWithValue("?", "" & MrcSlno)
            ssql = ssql & "AND MICRODETL.MRC_SEN4 IS NOT NULL "
            If showantibiotic = "N" Then
                ssql = ssql & " and nvl(MICRODETL.MRC_HIDEINPRINT4,'N')='N' "
            End If
            ' This ORDER BY sorts the combined result. For example, orders 1, 2, NULL and NULL
            ' give the two ordered antibiotics first, then the unordered ones alphabetically by
            ' ANC_DESC.
            ssql = ssql & "ORDER BY "
            ssql = ssql & "  ANN_ORDER NULLS LAST, "
            ssql = ssql & "  ANC_DESC "
            ' The command text is set only after the final clause is appended, so the markers and
            ' the four parameters are complete when it runs.
            tmpOleDbCommand.CommandText = ssql

            Using dataReader As OleDbDataReader = tmpOleDbCommand.ExecuteReader
                retDataTable.Load(dataReader)
            End Using

            tmpDataTable = retDataTable
            Return tmpDataTable

        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            tmpOleDbConnection.Dispose()
            tmpOleDbCommand.Dispose()
        End Try

    End Function
End Class
