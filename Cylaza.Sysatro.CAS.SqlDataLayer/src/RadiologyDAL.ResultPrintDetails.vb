' Reads radiology report, patient-header, doctor, booking and contrast data from an Oracle
' database, and marks scans as printed. Each public method opens its own connection from
' AppSettings, builds the SQL text, and loads the reader into a DataTable or reads a single value.
' On an exception it logs through SaveTextToFile and returns Nothing, or False for
' SavePrintStatus. The result-detail query uses System.Data.OracleClient with named ":"
' parameters, while the rest use OleDb with positional "?" markers. Comma-separated code lists go
' through SplitInList and then an Add...InParameters helper, which binds one parameter per item
' and returns the placeholder text spliced into IN (...).
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class RadiologyDAL


    ''' <summary>
    ''' Returns scan result rows for one bill serial and hospital code, limited to the given bill
    ''' counts and procedure codes, each joined with formatted form, radiologist and procedure
    ''' description, plus names looked up for the group, anaesthesia type, anaesthetist, entering
    ''' user and verifying user.
    ''' </summary>
    Public Function GetRadiologyResultDetilsForprint(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal pd_code As String, ByVal mh_code As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim ocmd As System.Data.OracleClient.OracleCommand
        Dim oConn As New System.Data.OracleClient.OracleConnection
        ocmd = New System.Data.OracleClient.OracleCommand
        Dim odt As New DataTable
        Dim sSQL As String = ""

        Try
            ' Uses GetConnectionStringForFunc rather than the GetConnectionString used by the
            ' OleDb methods, because this query runs through the Oracle client provider.
            oConn.ConnectionString = objAppSett.GetConnectionStringForFunc()
            oConn.Open()
            ocmd.Connection = oConn

            sSQL = "              SELECT SCAN_NO,"
            sSQL += "          scanresult.PT_NO,"
            sSQL += "          SCANDATA,"
            sSQL += "          IMPRESSION,"
            sSQL += "          REPORTNAME,"
            sSQL += "          SCAN_DATE,"
            sSQL += "          REFDO_CODE,"
            sSQL += "          scanresult.SRC_HTMLDATA,"
            sSQL += "          DOC_NAME,"
            sSQL += "          PTC_PTNAME,"
            sSQL += "          scanresult.SA_CODE,"
            sSQL += "          PTC_SEX,"
            sSQL += "          PTN_YEARAGE,"
            sSQL += "          PTN_MONTHAGE,"
            sSQL += "          PTN_DAYAGE,"
            sSQL += "          scanresult.FORMID,"
            sSQL += "          scanresult.bmc_slno,"
            sSQL += "          scanresult.pd_code,"
            sSQL += "          scanresult.PD_CODE,"
            sSQL += "          scanresult.bmc_cnt,"
            sSQL += "          scanresult.ou_code,"
            sSQL += "          SRC_RADDOCODE,"
            ' Each scalar subquery gives NULL when nothing matches, and Oracle fails the whole
            ' query if one returns more than one row.
            sSQL += "          (SELECT PGC_DESC"
            sSQL += "             FROM PROGROUP"
            sSQL += "            WHERE PROGROUP.PG_CODE = prodescription.PG_CODE)"
            sSQL += "             TESTGROUPNAME,"
            sSQL += "          pdc_desc,"
            ' NVL turns null flags into 'N', so callers can compare against 'Y' or 'N' without
            ' checking for DBNull.
            sSQL += "          NVL (scanresult.SCAN_PRINTED, 'N') SCAN_PRINTED,"
            sSQL += "          NVL (scanresult.SCAN_CHECKED, 'N') SCAN_CHECKED,"
            sSQL += "          scanresult.SRC_RADDOCODE,"
            sSQL += "          nvl(scanresult.SRC_ANAESTHESIA,'N') SRC_ANAESTHESIA,"
            sSQL += "          scanresult.AN_CODE,"
            sSQL += "          scanresult.SRC_REMARKS,"
            sSQL += "          (select ANESTYPE.ANC_DESC from ANESTYPE where ANESTYPE.an_code=scanresult.AN_CODE) ANC_DESC,"
            sSQL += "          (select DOCTOR.DOC_NAME from DOCTOR where DOCTOR.DO_CODE=scanresult.SRC_ANDOCODE) AnaesthDoctor,  "
            sSQL += "          TRIM(scanresult.US_CODE) EnteredUser,  "
            ' TRIM strips spaces from the stored user code so it can match USERS.US_CODE.
            sSQL += "          (SELECT USERS.USC_NAME FROM USERS WHERE TRIM(SCANRESULT.US_CODE)= USERS.US_CODE) EnteredUserName,nvl(scanresult.SRC_PRILIMINARY,'N') SRC_PRILIMINARY,  "
            sSQL += "         SCAN_CHECKUSCODE VerifiedUser,(SELECT USERS.USC_NAME FROM USERS WHERE TRIM(SCANRESULT.SCAN_CHECKUSCODE)= USERS.US_CODE) VerifiedUserName,nvl(SCANRESULT.src_modified,'N') src_modified "
            sSQL += "     FROM scanresult,"
            sSQL += "          FORMATEDFORM,"
            sSQL += "          DOCTOR,"
            sSQL += "          prodescription"
            ' (+) marks Oracle outer joins, so a scan without a formatted form or radiologist is
            ' still returned; the prodescription join is inner, so a scan whose PD_CODE has no
            ' description row is dropped.
            sSQL += "    WHERE     scanresult.FORMID = FORMATEDFORM.FORMID(+)"
            sSQL += "          AND scanresult.SRC_RADDOCODE = doctor.do_code(+)"
            sSQL += "          AND scanresult.PD_CODE = prodescription.pd_code"
            ' The bill serial and hospital code are embedded as literals with each single quote
            ' doubled, while the two lists below are bound parameters.
            sSQL += "          AND scanresult.bmc_slno = '" & Replace(BmcSlno.Trim, "'", "''") & "'"
            ' AddOracleInParameters adds parameters to ocmd as it builds the text, so it must run
            ' before ExecuteReader. For example, BmcCnt "1,2" binds bmccnt0 = "1" and bmccnt1 =
            ' "2" and inserts ":bmccnt0,:bmccnt1". A blank list adds no parameters and inserts
            ' nothing.
            sSQL += "          AND scanresult.bmc_cnt IN (" & AddOracleInParameters(ocmd, "bmccnt", BmcCnt.Trim) & ")"
            ' The prefix differs from the one above so the names of the two lists never collide on
            ' the same command.
            sSQL += "          AND scanresult.pd_code IN (" & AddOracleInParameters(ocmd, "pdcode", pd_code.Trim) & ")"
            sSQL += "          AND SRC_MHCODE = '" & Replace(mh_code.Trim, "'", "''") & "'"

            ocmd.CommandText = sSQL
            ' The Using block disposes the reader before the connection is closed.
            Using odr As OracleClient.OracleDataReader = ocmd.ExecuteReader()
                odt.Load(odr)
            End Using

            ' The connection is closed here and again in Finally; ADO.NET allows Close on an
            ' already closed connection.
            oConn.Close()

            Return odt

        Catch ex As Exception
            ' The log entry records the class, the method, the exception message and the raw URL
            ' of the current web request.
            Dim str As String = objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure callers get Nothing rather than an empty table, so they must test the
            ' result before reading rows.
            Return Nothing
        Finally
            ' Finally runs after the Return in both Try and Catch, so the command and connection
            ' are released on every path.
            oConn.Close()
            ocmd.Dispose()
            oConn.Dispose()
            objAppSett = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Splits a comma list into values, trimming each one. When an item is wrapped in single
    ''' quotes, it removes one pair and turns doubled quotes back into one, so SQL-literal style
    ''' input and bare input give the same values. For example, "'O''Neil', X" gives O'Neil and X.
    ''' Null or blank input gives an empty list, while an empty segment, as in "A,,B", is kept as an
    ''' empty string.
    ''' </summary>
    Private Shared Function SplitInList(ByVal values As String) As List(Of String)
        Dim items As New List(Of String)
        If values Is Nothing OrElse values.Trim() = "" Then
            Return items
        End If
        For Each part As String In values.Split(","c)
            Dim item As String = part.Trim()
            ' The length check stops a lone "'" from counting as both the opening and closing
            ' quote; for "'AB'" (length 4), Substring(1, 2) gives AB.
            If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                item = item.Substring(1, item.Length - 2).Replace("''", "'")
            End If
            items.Add(item)
        Next
        Return items
    End Function

    ''' <summary>
    ''' Binds each item from SplitInList as a string parameter named prefix plus its index, and
    ''' returns the colon-prefixed names joined by commas for an Oracle IN list. The prefix must be
    ''' unique within one command.
    ''' </summary>
    Private Shared Function AddOracleInParameters(ByVal cmd As System.Data.OracleClient.OracleCommand, ByVal prefix As String, ByVal values As String) As String
        Dim names As New List(Of String)
        Dim items As List(Of String) = SplitInList(values)
        For i As Integer = 0 To items.Count - 1
            Dim name As String = prefix & i.ToString()
            cmd.Parameters.AddWithValue(name, items(i))
            names.Add(":" & name)
        Next
        Return String.Join(",", names.ToArray())
    End Function

    ''' <summary>
    ''' OleDb binds parameters by position, so this returns one "?" per item and the names only
    ''' serve as labels. For example, "A,B" adds two parameters and returns "?,?". Parameters must
    ''' be added in the same order as their markers appear in the SQL text.
    ''' </summary>
    Private Shared Function AddOleDbInParameters(ByVal cmd As OleDbCommand, ByVal prefix As String, ByVal values As String) As String
        Dim marks As New List(Of String)
        Dim items As List(Of String) = SplitInList(values)
        For i As Integer = 0 To items.Count - 1
            cmd.Parameters.AddWithValue(prefix & i.ToString(), items(i))
            marks.Add("?")
        Next
        Return String.Join(",", marks.ToArray())
    End Function

    ''' <summary>
    ''' Returns header data for a printed report: bill master, salutation, consultant, bill detail
    ''' order number, bed, insurance flag, referring doctor and referring hospital, for one bill
    ''' serial and count. When pdcode is given, the result is limited to those procedures.
    ''' </summary>
    Public Function GetPatientInfoInPrint(ByVal bmcslno As String, ByVal bmccnt As String, Optional ByVal bmno As String = "", Optional ByVal pdcode As String = "") As DataTable

        Dim objAppSett As New AppSettings
        Dim ocmd As OleDbCommand
        Dim oConn As New OleDbConnection
        ocmd = New OleDbCommand
        Dim odt As New DataTable
        Dim sSQL As String = ""
        Dim SSQLNEW As String = ""

        Try
            oConn.ConnectionString = objAppSett.GetConnectionString()
            oConn.Open()
            ocmd.Connection = oConn

            sSQL = "             SELECT BILLMAST.PT_NO,"
            sSQL += "         SALUTATION.SAC_ALIAS,"
            sSQL += "         BILLMAST.PTC_NAME,"
            sSQL += "         BILLMAST.BM_NO,"
            sSQL += "         BILLMAST.BMD_DATE,"
            sSQL += "         BILLMAST.PTN_DAYAGE,"
            sSQL += "         BILLMAST.PTN_MONTHAGE,"
            ' Oracle treats '' as NULL, so these columns are always null and only give the result
            ' these column names.
            sSQL += "                  '' NURSE,"
            sSQL += "                  '' NURSE1,"
            sSQL += "                  '' BED,"
            sSQL += "                  '' BED1,"
            sSQL += "         BILLMAST.PTN_YEARAGE,"
            sSQL += "         BILLMAST.DO_CODE,"
            sSQL += "         BILLMAST.PTC_SEX,"
            sSQL += "         BILLMAST.BMC_IPOPIND,"
            sSQL += "         BILLMAST.IP_NO IP_NO,"
            sSQL += "         BILLMAST.BMC_SLNO,"
            sSQL += "                  '' STARTCHAR,"
            sSQL += "            scanresult.SCAN_ENTDATE RSLTEDT,"
            sSQL += "         scanresult.SCAN_CHECKEDDATE RSLTCKT,"
            sSQL += "         NVL(BILLMAST.BMC_MLC,'N') BMC_MLC,"
            sSQL += "         BILLMAST.BMC_PTCODE,"
            sSQL += "         BILLMAST.UT_CODE,"
            sSQL += "                  '' DP_CODE,"
            ' Builds "Salutation.Name" in initcap and falls back to 'Dr' when the doctor has no
            ' salutation row. The '..' replace covers aliases that already end with a period: an
            ' alias "dr." with name "RAM" gives "Dr..Ram" and then "Dr.Ram". With no matching
            ' doctor the result is "Dr.".
            sSQL += "          replace( NVL((SELECT initcap(salutation.SAC_ALIAS)FROM salutation WHERE SALUTATION.SA_CODE= DOCTOR.SA_CODE),'Dr')||'.'|| initcap( DOCTOR.DOC_NAME),'..','.') DOC_NAME, "
            ' The bed number comes from the bill's IP admission, so it is null when the bill has
            ' no IP_NO or no matching admission.
            sSQL += "   (SELECT BED.BDC_NO "
            sSQL += "          FROM IPADMISS, BED "
            sSQL += "         WHERE     IPADMISS.IP_NO=BILLMAST.IP_NO                "
            sSQL += "               AND IPADMISS.BD_CODE = BED.BD_CODE              "
            sSQL += "        ) BEDNO, "
            ' The insured column is 'N' when ins_slno is null and 'Y' otherwise; the referring
            ' doctor and hospital columns come from the outer joins added at the end.
            sSQL += "        BILLDETL.BDC_RADORDERNO ORDERNO,decode(nvl(ins_slno,'N'),'N','N','Y') insured,RC.DOC_NAME refDOC_NAME,nvl(rh.RHC_DESC,'')RHC_DESC "
            sSQL += "    FROM scanresult,"
            sSQL += "         BILLMAST,billdetl,"
            sSQL += "         SALUTATION,"
            sSQL += "         DOCTOR,refdoctor rc,REFHOSP rh "
            ' Salutation and bill detail are inner joins, and bill detail is matched on both bill
            ' serial and procedure code, so each scan pairs with its own billed line.
            sSQL += "   WHERE     scanresult.BMC_SLNO = BILLMAST.BMC_SLNO"
            sSQL += "         AND BILLMAST.SA_CODE = SALUTATION.SA_CODE"
            sSQL += "         AND BILLMAST.DO_CODE = DOCTOR.DO_CODE(+)"
            sSQL += "   AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            sSQL += "   AND SCANRESULT.PD_CODE=BILLDETL.PD_CODE"
            sSQL += "         AND scanresult.BMC_SLNO = '" & Replace(bmcslno, "'", "''") & "'"
            sSQL += "         AND scanresult.BMC_CNT = '" & Replace(bmccnt, "'", "''") & "'"
            ' Without pdcode, every scanned procedure on the bill is returned.
            If pdcode IsNot Nothing AndAlso pdcode.Trim() <> "" Then
                ' These are the only bound parameters in this query, so the "@pd_code" prefix only
                ' labels them and the "?" markers are matched by position.
                sSQL += "         AND scanresult.pd_code IN (" & AddOleDbInParameters(ocmd, "@pd_code", pdcode) & ")"
            End If
            ' The outer-join conditions come after the optional filter; their place within the
            ' WHERE clause does not change the result.
            sSQL += " AND RC.DO_CODE(+) =BILLMAST.BMC_DOCODE "
            sSQL += " and rh.RH_CODE(+) =BILLMAST.RH_CODE "

            ocmd.CommandText = sSQL
            Using odr As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(odr)
            End Using
            oConn.Close()

            Return odt

        Catch ex As Exception
            Dim str As String = objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists doctors with qualification and speciality, each with a display name of salutation, a
    ''' space and the name. With no As clause the return type is Object, so callers cast the result
    ''' to DataTable.
    ''' </summary>
    Function GetScanDoctors(ByVal HoCode As String)
        Dim objAppSett As New AppSettings
        Dim ocmd As OleDbCommand
        Dim oConn As New OleDbConnection
        ocmd = New OleDbCommand
        Dim odt As New DataTable
        Dim sSQL As String = ""
        Dim SSQLNEW As String = ""

        Try
            oConn.ConnectionString = objAppSett.GetConnectionString()
            oConn.Open()
            ocmd.Connection = oConn

            sSQL = "             SELECT doctor.do_code,"
            ' Unlike GetPatientInfoInPrint, a space separates the salutation and name and periods
            ' are left alone: an alias "dr." gives "Dr. NAME", and a missing salutation gives "Dr
            ' NAME".
            sSQL += "  nvl((select initcap(salutation.SAC_ALIAS) from salutation where salutation.sa_code= DOCTOR.sa_code),'Dr')||' '||  DOCTOR.DOC_NAME DOC_NAME ,"
            sSQL += "          DOCTOR.DOC_QUAL,"
            sSQL += "          SPECIALITY.SPC_DESC"


            sSQL += "     FROM doctor,  SPECIALITY"
            ' The speciality join is inner, so doctors whose SP_CODE has no SPECIALITY row are
            ' left out.
            sSQL += "    WHERE     SPECIALITY.SP_CODE = DOCTOR.SP_CODE"

            ocmd.CommandText = sSQL
            Using odr As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(odr)
            End Using
            oConn.Close()

            Return odt

        Catch ex As Exception
            Dim str As String = objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Sets SCAN_PRINTED = 'Y' for each scan in the list within one transaction. It returns True
    ''' only when every update touched at least one row; otherwise all earlier updates in the call
    ''' are rolled back and it returns False. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function SavePrintStatus(radPrintStausList As List(Of RadiolyPrintStatusDTO)) As Boolean
        Dim objAppSett As New AppSettings
        Dim odt As New DataTable
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim otran As OleDbTransaction
        Dim sSqlString As String = ""

        ' Opening the connection and starting the transaction happen before the Try, so a failure
        ' here reaches the caller as an exception instead of False.
        oconn.ConnectionString = objAppSett.GetConnectionString()
        oconn.Open()
        ocmd.Connection = oconn
        otran = oconn.BeginTransaction()
        ' OleDb requires each command on a connection with a pending transaction to carry that
        ' transaction.
        ocmd.Transaction = otran
        Try

            For Each rad As RadiolyPrintStatusDTO In radPrintStausList
                sSqlString = "update scanresult set SCAN_PRINTED='Y' where "
                sSqlString += " SCAN_NO='" & Replace(rad.ScanNo.Trim, "'", "''") & "'   "

                ocmd.CommandText = sSqlString

                ' Zero affected rows means no scan has that number; the throw sends control to
                ' Catch so the whole batch is rolled back.
                If ocmd.ExecuteNonQuery <= 0 Then
                    Throw New Exception("Print Status Not Updated for ScanNo: " & rad.ScanNo & " ")

                End If
            Next


            otran.Commit()
            oconn.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes every update made earlier in this call, including the ones that
            ' succeeded.
            otran.Rollback()
            Dim str As String = objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ocmd.Dispose()
            oconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns radiology bookings for one hospital, ordered by booking start time, and filtered by
    ''' ArrivalMark. "W" gives bookings on AppDate not yet marked arrived; "A" gives bookings that
    ''' arrived on AppDate; "L" gives arrived bookings whose scan or result is still pending; "C"
    ''' gives arrived bookings with both done. Any other mark adds no arrival or date filter.
    ''' </summary>
    Public Function GetWaitingPatientsForAppointment(ByVal AppDate As DateTime, ByVal MhCode As String, ByVal ArrivalMark As String) As DataTable

        Dim objAppSett As New AppSettings
        Dim ocmd As OleDbCommand
        Dim oConn As New OleDbConnection
        ocmd = New OleDbCommand
        Dim odt As New DataTable
        Dim sSQL As String = ""
        Try
            oConn.ConnectionString = objAppSett.GetConnectionString()
            oConn.Open()
            ocmd.Connection = oConn

            sSQL = "   SELECT NVL(RADIOLOGYBOOKING.PT_NO,'') PT_NO, "
            sSQL += "         RADIOLOGYBOOKING.BK_SLNO, "
            sSQL += "         RADIOLOGYBOOKING.PTC_SEX, "
            sSQL += "         PATIENT.PTC_PATIENTIMAGENAME, "
            ' Sex codes outside F, M, T and O give a null GENDER.
            sSQL += "         DECODE (RADIOLOGYBOOKING.PTC_SEX, "
            sSQL += "                 'F', 'Female', "
            sSQL += "                 'M', 'Male', "
            sSQL += "                 'T', 'Transgender', "
            sSQL += "                 'O', ' Other') "
            sSQL += "            GENDER, "
            sSQL += "         RADIOLOGYBOOKING.SA_CODE, "
            sSQL += "         INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, "
            sSQL += "         INITCAP ( "
            ' Periods are removed from the salutation before ". " is added, and 'Mr.' is the
            ' fallback. For example, "MRS." with name "ANN" becomes "MRS. ANN" and then "Mrs. Ann"
            ' through INITCAP, and a missing salutation gives "Mr. Ann".
            sSQL += "               REPLACE (NVL (SALUTATION.SAC_ALIAS, 'Mr.'), '.', '') "
            sSQL += "            || '. ' "
            sSQL += "            || RADIOLOGYBOOKING.PTC_NAME) "
            sSQL += "            PTC_NAME, "
            sSQL += "         RADIOLOGYBOOKING.PD_CODE, "
            sSQL += "         PRODESCRIPTION.PDC_DESC, "
            sSQL += "         RADIOLOGYBOOKING.EQ_TYPE_CODE, "
            sSQL += "         RADIOLOGYBOOKING.EQ_CODE, "
            sSQL += "         EQUIPMENTS.EQ_NAME, "
            sSQL += "         RADIOLOGYBOOKING.DO_CODE, "
            sSQL += "         DOCTOR.DOC_NAME, "
            sSQL += "         RADIOLOGYBOOKING.BOOK_DATE, "
            sSQL += "         RADIOLOGYBOOKING.BOOK_FRMTIME, "
            sSQL += "         RADIOLOGYBOOKING.PTC_MOBILE, "
            sSQL += "         NVL (RADIOLOGYBOOKING.EMERGENCY_MARK, 'N') EMERGENCY_MARK, "
            sSQL += "         NVL (RADIOLOGYBOOKING.PTC_MARK, 'N') PTC_MARK, "
            sSQL += "         NVL (RADIOLOGYBOOKING.PTC_CONFIRM, 'N') PTC_CONFIRM, "
            sSQL += "         RADIOLOGYBOOKING.REMARKS, "
            sSQL += "         RADIOLOGYBOOKING.CONFIRMREMARKS, "
            sSQL += "         NVL (RADIOLOGYBOOKING.BOOK_CANCEL, 'N') BOOK_CANCEL, "
            sSQL += "         NVL (RADIOLOGYBOOKING.BOOK_STATUS, 'N') BOOK_STATUS, "
            sSQL += "         NVL(RADIOLOGYBOOKING.RDC_SCAN,'N') RDC_SCAN, "
            sSQL += "         NVL(RADIOLOGYBOOKING.RDC_RESULTREADY,'N') RDC_RESULTREADY, "
            ' BilledStatus is 'Y' when the patient has an uncancelled bill with a line for the
            ' same procedure not yet accepted by radiology; rownum=1 keeps the scalar subquery to
            ' one row.
            sSQL += "         DECODE( "
            sSQL += "         (SELECT BILLDETL.bmc_slno FROM BILLDETL, "
            sSQL += "           billmast WHERE BILLDETL.PD_CODE    =RADIOLOGYBOOKING.PD_CODE "
            sSQL += "         AND NVL(BILLDETL.BDC_RADACCEPTED,'N')='N' "
            sSQL += "         AND billdetl.bmc_slno                =billmast.bmc_slno "
            sSQL += "         AND BILLMAST.PT_NO                   =RADIOLOGYBOOKING.PT_NO "
            sSQL += "         AND BILLMAST.BMC_CANCEL             IS NULL   and rownum=1 "
            sSQL += "         ),NULL,'N','Y') BilledStatus,NVL(RDN_TOKEN,0) RDN_TOKEN, "
            sSQL += "         Nvl(Rbc_Priority,'N') Rbc_Priority "
            sSQL += "   FROM RADIOLOGYBOOKING, "
            sSQL += "         PRODESCRIPTION, "
            sSQL += "         EQUIPMENTS, "
            sSQL += "         DOCTOR, "
            sSQL += "         SALUTATION, "
            sSQL += "         PATIENT "
            sSQL += "   WHERE     RADIOLOGYBOOKING.PD_CODE = PRODESCRIPTION.PD_CODE(+) "
            ' Equipment is an inner join on both type and code, so a booking without a matching
            ' equipment row is not listed.
            sSQL += "         AND RADIOLOGYBOOKING.EQ_TYPE_CODE = EQUIPMENTS.EQ_TYPE_CODE "
            sSQL += "         AND RADIOLOGYBOOKING.EQ_CODE = EQUIPMENTS.EQ_CODE"
            sSQL += "         AND RADIOLOGYBOOKING.DO_CODE = DOCTOR.DO_CODE(+) "
            sSQL += "         AND RADIOLOGYBOOKING.SA_CODE = SALUTATION.SA_CODE(+) "
            sSQL += "         AND RADIOLOGYBOOKING.PT_NO = PATIENT.PT_NO(+) "

            ' Each case limits the day to midnight through 23:59:59 of AppDate, formatted
            ' dd/MM/yyyy by GetDateString. "W" filters on BOOK_DATE, while the arrived cases
            ' filter on ARRIVED_TIME.
            Select Case ArrivalMark
                Case "W"
                    sSQL += "     AND NVL (RADIOLOGYBOOKING.PTC_MARK, 'N') = 'N' "
                    sSQL += "         AND RADIOLOGYBOOKING.BOOK_DATE between "
                    sSQL += "                TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') and "
                    sSQL += "                TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                Case "A"
                    sSQL += "     AND NVL (RADIOLOGYBOOKING.PTC_MARK, 'N') = 'Y' "
                    sSQL += "         AND RADIOLOGYBOOKING.ARRIVED_TIME between "
                    sSQL += "                TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') and "
                    sSQL += "                TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

                Case "L"
                    sSQL += "     AND NVL (RADIOLOGYBOOKING.PTC_MARK, 'N') = 'Y' "
                    sSQL += "         AND RADIOLOGYBOOKING.ARRIVED_TIME between "
                    sSQL += "                TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') and "
                    sSQL += "                TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    ' "L" and "C" split the arrived bookings of a day: "L" takes those where
                    ' either flag is not 'Y', and "C" takes those where both are 'Y'.
                    sSQL += "     AND (NVL(RADIOLOGYBOOKING.RDC_SCAN,'N')='N' OR NVL(RADIOLOGYBOOKING.RDC_RESULTREADY,'N')='N') "

                Case "C"
                    sSQL += "     AND NVL (RADIOLOGYBOOKING.PTC_MARK, 'N') = 'Y' "
                    sSQL += "         AND RADIOLOGYBOOKING.ARRIVED_TIME between "
                    sSQL += "                TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') and "
                    sSQL += "                TO_DATE ('" & New ClassDbFunctions().GetDateString(AppDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                    sSQL += "     AND NVL(RADIOLOGYBOOKING.RDC_SCAN,'N')='Y' AND NVL(RADIOLOGYBOOKING.RDC_RESULTREADY,'N')='Y' "
            End Select

            ' The hospital filter is added after the Select Case, so it applies to every
            ' ArrivalMark, including unmatched ones.
            sSQL += "         AND RADIOLOGYBOOKING.BMC_MHCODE = '" & Replace(MhCode, "'", "''") & "' "

            sSQL += "   ORDER BY RADIOLOGYBOOKING.BOOK_FRMTIME ASC "

            ocmd.CommandText = sSQL

            Using odr = ocmd.ExecuteReader()
                odt.Load(odr)
            End Using

            oConn.Close()

            Return odt

        Catch ex As Exception
            Dim str As String = objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oConn.Close()
            ocmd.Dispose()
            oConn.Dispose()
            objAppSett = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Returns the hospital's MHC_SHOWRADCHARGES flag, with 'N' when the column is null.
    ''' ExecuteScalar reads the first column of the first row and returns Nothing when the hospital
    ''' code matches no row, so the result is Nothing both then and on an exception.
    ''' </summary>
    Public Function GetChargeStatusForHospital(ByVal MhCode As String) As String

        Dim objAppSett As New AppSettings
        Dim ocmd As OleDbCommand
        Dim oConn As New OleDbConnection
        ocmd = New OleDbCommand
        Dim odt As New DataTable
        Dim sSQL As String = ""
        Try

            oConn.ConnectionString = objAppSett.GetConnectionString()
            oConn.Open()
            ocmd.Connection = oConn

            sSQL = "   SELECT NVL(MHC_SHOWRADCHARGES,'N') MHC_SHOWRADCHARGES  "
            sSQL += "   FROM MULTIHOSPITAL  "
            sSQL += "   WHERE  "
            sSQL += "        MH_CODE='" & Replace(MhCode, "'", "''") & "' "

            ocmd.CommandText = sSQL
            Dim oValues = ocmd.ExecuteScalar()

            Return CType(oValues, String)

        Catch ex As Exception
            Dim str As String = objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oConn.Close()
            ocmd.Dispose()
            oConn.Dispose()
            objAppSett = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the contrast agents recorded for one scan, ordered by contrast code, with
    ''' descriptions, a constant Saved = 1 and a constant Removed = 0 on every row.
    ''' </summary>
    Public Function GetRadiologyContrastDetails(ByVal ScanNo As String) As DataTable
        Dim objAppSett As New AppSettings
        Dim ocmd As OleDbCommand
        Dim oConn As New OleDbConnection
        ocmd = New OleDbCommand
        Dim odt As New DataTable
        Dim sSQL As String = ""
        Dim SSQLNEW As String = ""

        Try
            oConn.ConnectionString = objAppSett.GetConnectionString()
            oConn.Open()
            ocmd.Connection = oConn

            sSQL = "              SELECT bmc_slno,"
            sSQL += "             bdc_radorderno,"
            sSQL += "             scan_no,"
            sSQL += "             rcd_entrydate,"
            sSQL += "             rcc_contrastpdcode,"
            sSQL += "            nvl(rcc_reaction,'N') rcc_reaction,"
            sSQL += "             us_code,"
            sSQL += "             (SELECT pdc_desc"
            sSQL += "                FROM prodescription"
            sSQL += "               WHERE pd_code = radiologycontrastdetl.rcc_contrastpdcode)"
            sSQL += "                pdc_desc ,1 Saved,0 Removed"
            sSQL += "        FROM radiologycontrastdetl"
            ' TO_NUMBER converts the bound string, so a non-numeric ScanNo makes Oracle raise an
            ' error, which is logged, and the method returns Nothing.
            sSQL += "       WHERE scan_no = TO_NUMBER(?)"
            sSQL += "    ORDER BY rcc_contrastpdcode"

            ocmd.CommandText = sSQL
            ' This is the only parameter, so the "?" above takes it by position whatever its name.
            ocmd.Parameters.AddWithValue("@scan_no", ScanNo.Trim)

            Using odr = ocmd.ExecuteReader()
                odt.Load(odr)
            End Using

            oConn.Close()

            Return odt

        Catch ex As Exception
            Dim str As String = objAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()

        End Try

    End Function

End Class
