' Radiology data access against an Oracle database through OleDb; each call builds its SQL text
' and opens its own connection from AppSettings. SaveCancelResult cancels a batch of radiology
' results in one transaction, so either every item's work lands or none of it does. For each item
' it records the cancellation, resets the scan's status flags and those of any scan linked to it,
' and writes an audit row. GetPendingProcedures and GetPendingProceduresSrch read the same union
' of ordinary and insurance procedure requests for an outlet; the first covers today onward and
' the second a caller-given date range. Each method catches its own exceptions, logs them through
' AppSettings.SaveTextToFile and returns False or Nothing instead of throwing.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RadiologyDAL

    ''' <summary>
    ''' Returns True after committing and False after rolling back. There is no declared return
    ''' type, so the Boolean comes back as Object. An empty list opens and commits an empty
    ''' transaction and still returns True.
    ''' </summary>
    Public Function SaveCancelResult(LstCancelData As List(Of RadiologyResultCancelDTO))
        Dim ObjSettings As New AppSettings
        Dim dt As New DataTable
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim sSql As String = ""

        ' Starts as Nothing so the Catch block can tell whether a transaction exists. If Open or
        ' BeginTransaction fails, there is nothing to roll back.
        Dim OleTran As OleDbTransaction = Nothing

        Try
            Con.ConnectionString = ObjSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            ' OleDb rejects commands on a connection with a pending local transaction unless the
            ' command is enlisted. Every statement below reuses Cmd, so setting Cmd.Transaction
            ' once covers them all.
            OleTran = Con.BeginTransaction
            Cmd.Transaction = OleTran

            ' A failure on any item, even the last, rolls back the rows already written for
            ' earlier items.
            For Each CancelData As RadiologyResultCancelDTO In LstCancelData

                With CancelData
                    ' RSC_TYPE is always 'R' and RSD_CANCELDATE takes the database server's clock.
                    ' The entry and check dates are formatted with a 12-hour clock and AM/PM to
                    ' match the Oracle mask, so 2:05 PM becomes "02:05:00 PM". ScanNo is
                    ' concatenated without quotes and goes in as a numeric literal. The remarks
                    ' fill the one ? placeholder.
                    sSql = " INSERT INTO RESULTCANCELDETL (SCAN_NO, " & _
                           "                              BMC_SLNO, " & _
                           "                              BMC_CNT, " & _
                           "                              PD_CODE, " & _
                           "                              RSC_TYPE, " & _
                           "                              RSD_ENTDATE, " & _
                           "                              RSC_ENTUSCODE, " & _
                           "                              RSD_VERIFYDATE, " & _
                           "                              RSD_CHECKUSCODE, " & _
                           "                              RSD_CANCELDATE, " & _
                           "                              US_CODE, " & _
                           "                              RS_CODE, " & _
                           "                              RSC_REMARKS, " & _
                           "                              MH_CODE) " & _
                           "     VALUES (" & .ScanNo & ", " & _
                           "             '" & Replace(.BmcSlno, "'", "''") & "', " & _
                           "             '" & Replace(.BmcCnt, "'", "''") & "', " & _
                           "             '" & Replace(.PdCode, "'", "''") & "', " & _
                           "             'R', " & _
                           "             TO_DATE ('" & New ClassDbFunctions().GetDateString(.EntDate, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM'), " & _
                           "             '" & Replace(.EntUsCode, "'", "''") & "', " & _
                           "             TO_DATE ('" & New ClassDbFunctions().GetDateString(.ChkDate, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM'), " & _
                           "             '" & Replace(.ChkUsCode, "'", "''") & "', " & _
                           "             SYSDATE, " & _
                           "             '" & Replace(.UserCode, "'", "''") & "', " & _
                           "             '" & Replace(.ErrCode, "'", "''") & "', " & _
                           "             ?, " & _
                           "             '" & Replace(.MultiHospitalCode, "'", "''") & "') "

                End With

                Cmd.CommandText = sSql
                ' Cmd is reused across iterations, so parameters from the previous item are
                ' cleared. Otherwise a second item would bind two parameters to one placeholder.
                Cmd.Parameters.Clear()

                ' OleDb binds parameters by position, not by name, so this unnamed parameter fills
                ' the single ? in the insert.
                Dim pRemark As New OleDbParameter("", OleDbType.VarChar)
                pRemark.Value = CancelData.ErrRemarks
                Cmd.Parameters.Add(pRemark)

                Dim iRet As Integer
                iRet = Cmd.ExecuteNonQuery

                ' The status reset, linked-scan reset and audit row run only when the insert
                ' reports an affected row. A zero count skips them for this item, and the loop
                ' goes on.
                If iRet > 0 Then
                    sSql = ""

                    ' Sets the four status flags of the cancelled scan back to 'N' and blanks its
                    ' three link columns. The affected-row count is not checked, so a ScanNo with
                    ' no SCANRESULT row simply changes nothing.
                    sSql = " UPDATE SCANRESULT "
                    sSql &= "   SET SCAN_ENTERED = 'N', "
                    sSql &= "       SCAN_CHECKED = 'N', "
                    sSql &= "       SCAN_PRINTED = 'N', "
                    sSql &= "       SRC_DELIVERED = 'N',src_linkedbmcslno='',src_linkedbmcCnt='',src_linkedpdcode='' "
                    sSql &= " WHERE SCAN_NO = " & CancelData.ScanNo & " "

                    Cmd.CommandText = sSql

                    Dim iRet1 As Integer
                    iRet1 = Cmd.ExecuteNonQuery

                    ' Finds a scan whose link columns point at this item's BmcSlno, BmcCnt and
                    ' PdCode. Oracle stores '' as NULL, and the update above blanked the cancelled
                    ' scan's own links, so those columns no longer equal any value and this lookup
                    ' cannot match the cancelled scan.
                    sSql = " SELECT Scan_no from scanresult where scanresult.src_linkedbmcslno='" & Replace(CancelData.BmcSlno, "'", "''") & "' and scanresult.src_linkedbmcCnt='" & Replace(CancelData.BmcCnt, "'", "''") & "' "
                    sSql &= " and scanresult.src_linkedpdcode='" & Replace(CancelData.PdCode, "'", "''") & "' "
                    Cmd.CommandText = sSql
                    ' ExecuteScalar gives the first column of the first row, or Nothing when no
                    ' row matches. Appending "" turns Nothing or DBNull into "", and Val of that
                    ' is 0. So no match gives 0 and the branch is skipped, while a row with scan
                    ' number 1234 gives 1234. With several matches, only the first returned is
                    ' reset.
                    Dim value As Long = Val(Cmd.ExecuteScalar & "")

                    If value > 0 Then
                        ' Applies the same reset to the linked scan, so it also returns to
                        ' unentered with no link.
                        sSql = " UPDATE SCANRESULT "
                        sSql &= "   SET SCAN_ENTERED = 'N', "
                        sSql &= "       SCAN_CHECKED = 'N', "
                        sSql &= "       SCAN_PRINTED = 'N', "
                        sSql &= "       SRC_DELIVERED = 'N',src_linkedbmcslno='',src_linkedbmcCnt='',src_linkedpdcode='' "
                        sSql &= " WHERE SCAN_NO = " & value & " "

                        Cmd.CommandText = sSql
                        Cmd.ExecuteNonQuery()
                    End If

                    ' The audit row is written inside the same transaction, so it disappears if a
                    ' later item fails. The module is 'RD', the type 'CANCEL RESULT', the before
                    ' value is the test name, the action 'C' and the after value 'Cancelled'.
                    ' UserCode fills both US_CODE and CREATED_US_CODE.
                    sSql = ""
                    sSql = " INSERT INTO APPLOG (APC_MODULE, "
                    sSql &= "                    APD_DATE, "
                    sSql &= "                    APC_DOCNO, "
                    sSql &= "                    APD_DOCDATE, "
                    sSql &= "                    APC_TYPE, "
                    sSql &= "                    APC_BEFORE, "
                    sSql &= "                    APC_ACTION, "
                    sSql &= "                    APC_AFTER, "
                    sSql &= "                    PT_NO, "
                    sSql &= "                    US_CODE, "
                    sSql &= "                    APC_REASON, "
                    sSql &= "                    CREATED_US_CODE, "
                    sSql &= "                    APC_MHCODE, "
                    sSql &= "                    APC_MACHINE, "
                    sSql &= "                    APC_OSUSER, "
                    sSql &= "                    APC_MODULEFROM) "
                    sSql &= "     VALUES ('RD', "
                    sSql &= "             SYSDATE, "
                    sSql &= "             '" & Replace(CancelData.Bmno, "'", "''") & "', "
                    ' Uses the same 12-hour format and matching mask as the dates in the cancel
                    ' insert.
                    sSql &= "             TO_DATE ('" & New ClassDbFunctions().GetDateString(CancelData.BmDDate, "dd/MM/yyyy hh:mm:ss tt") & "', 'dd/MM/yyyy HH12:MI:SS AM'), "
                    sSql &= "             'CANCEL RESULT', "
                    sSql &= "             '" & Replace(CancelData.TestName, "'", "''") & "', "
                    sSql &= "             'C', "
                    sSql &= "             'Cancelled', "
                    sSql &= "             '" & Replace(CancelData.PatNo, "'", "''") & "', "
                    sSql &= "             '" & Replace(CancelData.UserCode, "'", "''") & "', "
                    sSql &= "             '" & Replace(CancelData.ErrReason, "'", "''") & "', "
                    sSql &= "             '" & Replace(CancelData.UserCode, "'", "''") & "', "
                    sSql &= "             '" & Replace(CancelData.MultiHospitalCode, "'", "''") & "', "
                    sSql &= "             '" & Replace(CancelData.MachineName, "'", "''") & "', "
                    sSql &= "             '" & Replace(CancelData.OsUser, "'", "''") & "', "
                    sSql &= "             '" & Replace(CancelData.ModuleName, "'", "''") & "') "

                    Cmd.CommandText = sSql

                    Dim iRet2 As Integer
                    iRet2 = Cmd.ExecuteNonQuery()
                End If
            Next

            ' Commits only after every item has gone through, making the whole batch visible at
            ' once.
            OleTran.Commit()
            Con.Close()

            Return True

        Catch ex As Exception
            ' Rolls back every statement issued in the loop. The log line records the class,
            ' method, exception message and the current request's raw URL.
            If OleTran IsNot Nothing Then OleTran.Rollback()
            ObjSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The caller gets only False and cannot tell which item failed. Nothing from the batch
            ' is kept.
            Return False
        Finally
            ' Finally runs on both the success and failure paths, after the Return value is set.
            Cmd.Dispose()
            Con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a table of pending procedure requests for one outlet dated from midnight today
    ''' onward. It is empty when none qualify and Nothing when the query fails.
    ''' </summary>
    Public Function GetPendingProcedures(Optional Outlet As String = "") As DataTable
        Dim ObjSettings As New AppSettings
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sSql1 As String = ""
        Try
            Con.ConnectionString = ObjSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            ' The outer query numbers rows by DT descending, so SlNo 1 is the newest request. A
            ' missing priority code becomes 'N' here. PRIORITY spells out only 'H' and 'L' and
            ' stays NULL for anything else, so a NULL code yields PROCEDURE_PRIORITY 'N' and
            ' PRIORITY NULL.
            sSql = "SELECT ROW_NUMBER() OVER(ORDER BY DT DESC) SlNo, DT, IP_NO, "
            sSql &= "KEY_SLNO, "
            sSql &= "REQUESTFROM, "
            sSql &= "DO_CODE, "
            sSql &= "DOC_NAME, "
            sSql &= "PD_CODE, "
            sSql &= "REMARKS, "
            sSql &= "PDC_DESC,Nvl(PROCEDURE_PRIORITY,'N') PROCEDURE_PRIORITY, "
            sSql &= "PRIORITY, "
            sSql &= "PT_NO, SA_CODE, "
            sSql &= "PTC_PTNAME, "
            sSql &= "GENDER, "
            sSql &= "PTD_DOB, "
            sSql &= "PTN_YEARAGE, "
            sSql &= "PTC_LOADD1, "
            sSql &= "PTC_LOADD2, "
            sSql &= "PTC_MOBILE, "
            sSql &= "PTC_EMAIL,PTC_PATIENTIMAGENAME, "
            sSql &= "INSCHK ,SAC_ALIAS "
            ' The first branch reads ordinary requests (PATPROCDREQMST/PATPROCDREQDET) and tags
            ' them INSCHK 'NA'. Its gender decode maps only 'F' to Female; any other value,
            ' including NULL, becomes Male.
            sSql &= "FROM (SELECT M.PRD_DATE AS DT,  M.IP_NO, "
            sSql &= "M.PR_SLNO AS KEY_SLNO, "
            sSql &= "O.OUC_DESC REQUESTFROM, "
            sSql &= "M.DO_CODE, "
            sSql &= "D.DOC_NAME, "
            sSql &= "R.PD_CODE, "
            sSql &= "R.REMARKS, "
            sSql &= "P.PDC_DESC,PROCEDURE_PRIORITY, "
            sSql &= "DECODE (R.PROCEDURE_PRIORITY,  'H', 'High',  'L', 'Low') PRIORITY, "
            sSql &= "T.PT_NO, T.SA_CODE, "
            sSql &= "T.PTC_PTNAME, "
            sSql &= "DECODE (T.PTC_SEX, 'F', 'Female', 'Male') GENDER, "
            sSql &= "T.PTD_DOB, "
            sSql &= "T.PTN_YEARAGE, "
            sSql &= "T.PTC_LOADD1, "
            sSql &= "T.PTC_LOADD2, "
            sSql &= "T.PTC_MOBILE, "
            sSql &= "T.PTC_EMAIL, "
            sSql &= "  T.PTC_PATIENTIMAGENAME, "
            sSql &= "'NA' INSCHK,  S.SAC_ALIAS "
            sSql &= " FROM PATPROCDREQMST M, "
            sSql &= "PATPROCDREQDET R, "
            sSql &= "DOCTOR D, "
            sSql &= "PRODESCRIPTION P, "
            sSql &= "PATIENT T, "
            sSql &= "OUTLET O,SALUTATION S "
            sSql &= "WHERE     M.PR_SLNO = R.PR_SLNO "
            sSql &= "AND M.DO_CODE = D.DO_CODE "
            sSql &= "AND R.PD_CODE = P.PD_CODE "
            sSql &= "AND M.PT_NO = T.PT_NO "
            sSql &= " AND S.SA_CODE = T.SA_CODE "
            sSql &= "AND M.OU_CODE = O.OU_CODE "
            ' The outlet is trimmed and its quotes doubled. With the default empty Outlet the
            ' literal is '', which Oracle treats as NULL, so no row matches and the result is
            ' empty. This branch filters on the master's LB_CODE, while the insurance branch
            ' filters on the detail's.
            sSql &= "AND M.LB_CODE = '" & Replace(Trim(Outlet), "'", "''") & "' "
            ' NVL with 'Y' makes a NULL cancel flag count as not cancelled; only 'C' excludes a
            ' request.
            sSql &= "AND NVL (M.PRC_CANCEL, 'Y') <> 'C' "
            ' TRUNC(SYSDATE) is midnight today on the database server, so yesterday's open
            ' requests are not returned.
            sSql &= "AND M.PRD_DATE >= TRUNC (SYSDATE) "
            sSql &= "AND R.RAD_BKSLNO IS NULL "
            ' UNION ALL requires both branches to list their columns in the same order with
            ' compatible types. Any column change must be made in both branches.
            sSql &= "UNION ALL "
            ' The second branch reads insurance requests and tags them INSCHK 'Insurance'. It
            ' takes the priority from the master row and decodes gender into M, F, T and O, with
            ' anything else shown as Other.
            sSql &= "SELECT M.INS_DATE AS DT,  M.IP_NO, "
            sSql &= "M.INC_SLNO AS KEY_SLNO, "
            sSql &= "O.OUC_DESC REQUESTFROM, "
            sSql &= "M.DO_CODE, "
            sSql &= "D.DOC_NAME, "
            sSql &= "R.PD_CODE, "
            sSql &= "R.REMARKS, "
            sSql &= "P.PDC_DESC,M.INS_PRIORITY PROCEDURE_PRIORITY, "
            sSql &= "DECODE (M.INS_PRIORITY,  'H', 'High',  'L', 'Low') PRIORITY, "
            sSql &= "T.PT_NO, T.SA_CODE, "
            sSql &= "T.PTC_PTNAME, "
            sSql &= " Decode (T.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') GENDER, "
            sSql &= "T.PTD_DOB, "
            sSql &= "T.PTN_YEARAGE, "
            sSql &= "T.PTC_LOADD1, "
            sSql &= "T.PTC_LOADD2, "
            sSql &= "T.PTC_MOBILE, "
            sSql &= "T.PTC_EMAIL, "
            sSql &= "  T.PTC_PATIENTIMAGENAME, "
            sSql &= "'Insurance' INSCHK,   S.SAC_ALIAS "
            sSql &= " FROM INSPROCREQMST M, "
            sSql &= "INSPROCREQDETL R, "
            sSql &= "DOCTOR D, "
            sSql &= "PRODESCRIPTION P, "
            sSql &= "PATIENT T, "
            sSql &= "OUTLET O , SALUTATION S "
            sSql &= "WHERE M.INC_SLNO = R.INC_SLNO "
            sSql &= "AND M.DO_CODE = D.DO_CODE "
            sSql &= "AND R.PD_CODE = P.PD_CODE "
            sSql &= "AND M.PT_NO = T.PT_NO "
            sSql &= "AND S.SA_CODE = T.SA_CODE "
            sSql &= "AND M.OU_CODE = O.OU_CODE "
            sSql &= "AND R.LB_CODE = '" & Replace(Trim(Outlet), "'", "''") & "' "
            ' Only open requests (INC_CLOSE 'N') qualify. Detail rows with a PR_SLNO already set,
            ' or with RAD_BKSLNO set, are excluded.
            sSql &= "AND M.INC_CLOSE = 'N' "
            sSql &= "AND R.PR_SLNO IS NULL "
            sSql &= "AND R.RAD_BKSLNO IS NULL "
            sSql &= "AND M.INS_DATE >= TRUNC (SYSDATE) "
            sSql &= ") "
            ' This filter applies to the union's combined rows. A procedure absent from
            ' EQUIPMENT_PROCEDUREMAPPING is dropped whichever branch produced it.
            sSql &= "WHERE PD_CODE IN (SELECT PD_CODE FROM EQUIPMENT_PROCEDUREMAPPING) "
            sSql &= "ORDER BY DT DESC "

            Cmd.CommandText = sSql
            ' DataTable.Load builds its columns from the reader's schema. The Using block closes
            ' the reader before the connection is closed.
            Using oReader As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(oReader)
            End Using

            Con.Close()

            Return dt
        Catch ex As Exception
            ObjSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (failure) apart from an empty table (no pending requests).
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same union and outlet rules as GetPendingProcedures, but over an inclusive date range. It
    ''' also returns month and day ages, uses the four-value gender decode in both branches, and
    ''' defaults a missing priority code to 'L'.
    ''' </summary>
    Public Function GetPendingProceduresSrch(DateFrm As Date, DateTo As Date, Optional Outlet As String = "") As DataTable
        Dim ObjSettings As New AppSettings
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sSql1 As String = ""
        Try
            Con.ConnectionString = ObjSettings.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            sSql = "SELECT ROW_NUMBER() OVER(ORDER BY DT DESC) SlNo, DT, IP_NO, "
            sSql &= "KEY_SLNO, "
            sSql &= "REQUESTFROM, "
            sSql &= "DO_CODE, "
            sSql &= "DOC_NAME, "
            sSql &= "PD_CODE, "
            sSql &= "REMARKS, "
            ' Here a NULL priority code becomes 'L', not 'N' as in GetPendingProcedures.
            sSql &= "PDC_DESC,Nvl(PROCEDURE_PRIORITY,'L') PROCEDURE_PRIORITY, "
            sSql &= "PRIORITY, "
            sSql &= "PT_NO, SA_CODE, "
            sSql &= "PTC_PTNAME, "
            sSql &= "GENDER, "
            sSql &= "PTD_DOB, "
            sSql &= "PTN_YEARAGE, PTN_MONTHAGE, PTN_DAYAGE, "
            sSql &= "PTC_LOADD1, "
            sSql &= "PTC_LOADD2, "
            sSql &= "PTC_MOBILE, "
            sSql &= "PTC_EMAIL,PTC_PATIENTIMAGENAME, "
            sSql &= "INSCHK, SAC_ALIAS "
            sSql &= "FROM (SELECT M.PRD_DATE AS DT,  M.IP_NO, "
            sSql &= "M.PR_SLNO AS KEY_SLNO, "
            sSql &= "O.OUC_DESC REQUESTFROM, "
            sSql &= "M.DO_CODE, "
            sSql &= "D.DOC_NAME, "
            sSql &= "R.PD_CODE, "
            sSql &= "R.REMARKS, "
            ' The ordinary branch reads the priority from the detail row.
            sSql &= "P.PDC_DESC,R.PROCEDURE_PRIORITY, "
            sSql &= "DECODE (R.PROCEDURE_PRIORITY,  'H', 'High',  'L', 'Low') PRIORITY, "
            sSql &= "T.PT_NO, T.SA_CODE, "
            sSql &= "T.PTC_PTNAME, "
            sSql &= " Decode (T.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')GENDER , "
            sSql &= "T.PTD_DOB, "
            sSql &= "T.PTN_YEARAGE,T.PTN_MONTHAGE, T.PTN_DAYAGE, "
            sSql &= "T.PTC_LOADD1, "
            sSql &= "T.PTC_LOADD2, "
            sSql &= "T.PTC_MOBILE, "
            sSql &= "T.PTC_EMAIL, "
            sSql &= "  T.PTC_PATIENTIMAGENAME, "
            sSql &= "'NA' INSCHK, S.SAC_ALIAS "
            sSql &= "FROM PATPROCDREQMST M, "
            sSql &= "PATPROCDREQDET R, "
            sSql &= "DOCTOR D, "
            sSql &= "PRODESCRIPTION P, "
            sSql &= "PATIENT T, "
            sSql &= "OUTLET O, SALUTATION S "
            sSql &= "WHERE     M.PR_SLNO = R.PR_SLNO "
            sSql &= "AND M.DO_CODE = D.DO_CODE "
            sSql &= "AND R.PD_CODE = P.PD_CODE "
            sSql &= "AND M.PT_NO = T.PT_NO "
            sSql &= " AND S.SA_CODE = T.SA_CODE "
            sSql &= "AND M.OU_CODE = O.OU_CODE "
            sSql &= "AND M.LB_CODE = '" & Replace(Trim(Outlet), "'", "''") & "' "
            sSql &= "AND NVL (M.PRC_CANCEL, 'Y') <> 'C' "
            ' The dates are formatted with the invariant culture so the slashes and digits match
            ' the dd/MM/yyyy mask whatever the server culture. Only the date parts are used, so
            ' any time in DateFrm or DateTo is ignored. The lower bound is midnight of DateFrm,
            ' and the upper bound appends 23:59:59 so the whole of DateTo counts. Equal dates
            ' cover that single day, and DateFrm later than DateTo returns no rows.
            sSql &= "AND M.PRD_DATE >=TO_DATE ('" & DateFrm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy') "
            sSql &= "AND M.PRD_DATE <= TO_DATE ( '" & DateTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sSql &= "AND R.RAD_BKSLNO IS NULL "
            sSql &= "UNION ALL "
            sSql &= "SELECT M.INS_DATE AS DT,  M.IP_NO, "
            sSql &= "M.INC_SLNO AS KEY_SLNO, "
            sSql &= "O.OUC_DESC REQUESTFROM, "
            sSql &= "M.DO_CODE, "
            sSql &= "D.DOC_NAME, "
            sSql &= "R.PD_CODE, "
            sSql &= "R.REMARKS, "
            sSql &= "P.PDC_DESC,M.INS_PRIORITY PROCEDURE_PRIORITY,"
            sSql &= "DECODE (M.INS_PRIORITY,  'H', 'High',  'L', 'Low') PRIORITY, "
            sSql &= "T.PT_NO, T.SA_CODE, "
            sSql &= "T.PTC_PTNAME, "
            sSql &= "  Decode (T.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')GENDER , "
            sSql &= "T.PTD_DOB, "
            sSql &= "T.PTN_YEARAGE, T.PTN_MONTHAGE, T.PTN_DAYAGE, "
            sSql &= "T.PTC_LOADD1, "
            sSql &= "T.PTC_LOADD2, "
            sSql &= "T.PTC_MOBILE, "
            sSql &= "T.PTC_EMAIL, "
            sSql &= "  T.PTC_PATIENTIMAGENAME, "
            sSql &= "'Insurance' INSCHK , S.SAC_ALIAS "
            sSql &= "FROM INSPROCREQMST M, "
            sSql &= "INSPROCREQDETL R, "
            sSql &= "DOCTOR D, "
            sSql &= "PRODESCRIPTION P, "
            sSql &= "PATIENT T, "
            sSql &= "OUTLET O , SALUTATION S "
            sSql &= "WHERE     M.INC_SLNO = R.INC_SLNO "
            sSql &= "AND M.DO_CODE = D.DO_CODE "
            sSql &= "AND R.PD_CODE = P.PD_CODE "
            sSql &= "AND M.PT_NO = T.PT_NO "
            sSql &= "AND S.SA_CODE  = T.SA_CODE "
            sSql &= "AND M.OU_CODE = O.OU_CODE "
            sSql &= "AND R.LB_CODE = '" & Replace(Trim(Outlet), "'", "''") & "' "
            sSql &= "AND M.INC_CLOSE = 'N' "
            sSql &= "AND R.PR_SLNO IS NULL "
            sSql &= "AND R.RAD_BKSLNO IS NULL "
            ' Applies the same inclusive day bounds to the insurance request date.
            sSql &= "AND M.INS_DATE >=TO_DATE ('" & DateFrm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy') "
            sSql &= "AND M.INS_DATE <= TO_DATE ( '" & DateTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sSql &= ") "
            sSql &= "WHERE PD_CODE IN (SELECT PD_CODE FROM EQUIPMENT_PROCEDUREMAPPING) "
            sSql &= "ORDER BY DT DESC "

            Cmd.CommandText = sSql
            ' The table's columns come from the reader's schema, so callers must reference this
            ' method's column names.
            Using oReader As OleDbDataReader = Cmd.ExecuteReader
                dt.Load(oReader)
            End Using

            Con.Close()

            Return dt
        Catch ex As Exception
            ObjSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing after logging, as opposed to an empty table when the range holds no
            ' pending requests.
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

End Class
