' GetCurrentDayBill builds one Oracle SELECT as text, runs it over an OleDb connection and returns
' the rows as a DataTable of at most 50 bill lines, newest bill date first. ipop picks up to two
' branches with the same column list: one for bills with no IP_NO, and one for bills joined
' through IPADMISS, BED and NURSTATION. With "A" the two are joined by UNION ALL. Both branches
' apply the same optional filters, most written into the text as quoted literals, while NS_CODES
' is bound as positional OleDb parameters. On an exception the method logs through AppSettings and
' returns Nothing.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web


Partial Public Class SampleCollectionDAL

#Region "Consolidated Sample Collection"
  ''' <summary>
  ''' Every argument is optional. An empty or blank string adds no filter, except PG_CODES, which is
  ''' always applied unless sPickUpBy is set. Both date bounds are always written into the query, so
  ''' callers need to pass dFrmDate and dToDate.
  ''' </summary>
  Public Function GetCurrentDayBill(Optional ByVal PatientNo As String = "", Optional ByVal MhCode As String = "", Optional ByVal _SFilter As String = "", _
                                      Optional ByVal NS_CODES As String = "", Optional ByVal PG_CODES As String = "", Optional ByVal dFrmDate As DateTime = Nothing, Optional ByVal dToDate As DateTime = Nothing, Optional ByVal NewQuery As String = "N", Optional ByVal BmNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal ipop As String = "", Optional ByVal ServiceNo As String = "", Optional ByVal mobileno As String = "", Optional ByVal sPickUpBy As String = "", Optional ByVal sRhCode As String = "") As DataTable

    Dim appSettings As New AppSettings
    Dim MyConnection As New OleDbConnection
    Dim MyCommand As New OleDbCommand
    Dim oDTTodaysBillDetails As New DataTable
    Dim dt As DataTable
    Dim sSql As String = ""
    Dim objCommon As New ClassDbFunctions

    Try
      ' The connection is opened before the SQL is built, because the NS_CODES loop adds
      ' parameters to MyCommand while the text is being assembled; Finally disposes both objects
      ' on every path.
      MyConnection.ConnectionString = appSettings.GetConnectionString()
      MyConnection.Open()
      MyCommand.Connection = MyConnection

      ' Only "", "ALL" and "all" become "A". After this, "I" keeps only the second branch, "O"
      ' keeps only the first, and "A" keeps both.
      If (ipop = "" Or ipop = "ALL" Or ipop = "all") Then
        ipop = "A"
      End If
      ' Quotes are stripped, trailing commas dropped, then each comma becomes ',' and the whole is
      ' wrapped in quotes: "A1,B2," and "'A1','B2'" both give 'A1','B2'. An empty PG_CODES gives
      ' '', which Oracle reads as NULL, so the IN list then matches no row.
      PG_CODES = "'" & PG_CODES.Replace("'", "").TrimEnd(","c).Replace(",", "','") & "'"
      ' The outer SELECT wraps the whole union as SAMPLETABLE, so ROWNUM and DISTINCT act on the
      ' combined rows and not on each branch.
      sSql = " SELECT DISTINCT SAMPLETABLE.*  "
      sSql = sSql + " FROM   ( "
      If ipop <> "I" Then
        sSql = sSql + " SELECT distinct BILLMAST.OU_CODE,PATIENT.PTC_SERVNO PTC_SERVNO,  "
        sSql = sSql + "               (SELECT OUC_DESC  "
        sSql = sSql + "                FROM   OUTLET  "
        sSql = sSql + "                WHERE  OUTLET.OU_CODE = BILLMAST.OU_CODE)         OutletName,  "
        sSql = sSql + "               (SELECT BLCOUNTER.CNC_DESC  "
        sSql = sSql + "                FROM   BLCOUNTER  "
        sSql = sSql + "                WHERE  BLCOUNTER.CN_CODE = BILLMAST.CN_CODE)      Counter,  "
        sSql = sSql + "               BILLMAST.BM_NO                                     BillNo,  "
        sSql = sSql + "               BILLMAST.PT_NO                                     PtNo,  "
        sSql = sSql + "               BILLMAST.BMC_CACR,  "
        ' BMC_CACR codes other than the five listed give a NULL BillType.
        sSql = sSql + "               Decode (BILLMAST.BMC_CACR, 'C', 'Cash',  "
        sSql = sSql + "                                          'O', 'OP Credit',  "
        sSql = sSql + "                                          'M', 'Complimentary',  "
        sSql = sSql + "                                          'R', 'Credit',  "
        sSql = sSql + "                                          'I', 'Inpatient')       BillType,  "
        sSql = sSql + "               BILLMAST.BMD_DATE                                  BillDate,  "
        sSql = sSql + "               BILLMAST.CN_CODE,  "
        ' Prefixes the bill name with the salutation alias and a dot, for example alias "Mr" gives
        ' "Mr.NAME". When no SALUTATION row matches, the subquery is NULL and Oracle's || leaves
        ' just the name.
        sSql = sSql + "               (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE)||BILLMAST.PTC_NAME                                  PtName,  "
        sSql = sSql + "               BILLMAST.BMC_COMPLETED,  "
        sSql = sSql + "               BILLMAST.RC_CODE,  "
        sSql = sSql + "               BILLMAST.BMC_SLNO                                  BillSlno,  "
        sSql = sSql + "               Nvl (PATIENT.PTC_PTTYPE, 'NO')                     PTC_PTTYPE,  "
        sSql = sSql + "               Nvl (BMC_PRIORITY, 'N')                            TSC_URGENT,  "
        sSql = sSql + "               BILLMAST.BMC_PTCODE,  "
        ' Counts this patient's PAT_DIS_STATUS rows of type 'VL' with status 'Y'. The CN count
        ' below works the same way; both are 0 when no rows exist.
        sSql = sSql + "               (SELECT Count (*)  "
        sSql = sSql + "                FROM   PAT_DIS_STATUS VL  "
        sSql = sSql + "                WHERE  VL.PT_NO = BILLMAST.PT_NO  "
        sSql = sSql + "                       AND PDC_DISTYPE = 'VL'  "
        sSql = sSql + "                       AND PDC_STATUS = 'Y')                      VL_DISEASES,  "
        sSql = sSql + "               (SELECT Count (*)  "
        sSql = sSql + "                FROM   PAT_DIS_STATUS CN  "
        sSql = sSql + "                WHERE  CN.PT_NO = BILLMAST.PT_NO  "
        sSql = sSql + "                       AND PDC_DISTYPE = 'CN'  "
        sSql = sSql + "                       AND PDC_STATUS = 'Y')                      CN_DISEASES,  "
        sSql = sSql + "               Nvl (BILLMAST.BMC_IPOP, 'O')                       BMC_IPOP,  "
        sSql = sSql + "               Nvl (BILLMAST.BMC_ER, 'N')                         BMC_ER,  "
        ' Empty literals stand in for the nursing-station and bed columns so that this branch has
        ' the same column count and order as the second one, which UNION ALL requires.
        sSql = sSql + "               ''                                                 NS_CODE,  "
        sSql = sSql + "               ''                                                 NURSTATIONS,  "
        sSql = sSql + "               'O'                                                OPIP,  "
        sSql = sSql + "              '' bedno,REFHOSP.RH_CODE, REFHOSP.RHC_DESC  "
        sSql = sSql + "        FROM   BILLDETL,  "
        sSql = sSql + "               BILLMAST, "
        sSql = sSql + "               PATIENT, "
        sSql = sSql + "               PRODESCRIPTION, "
        sSql = sSql + "               PROGROUP,REFHOSP "
        sSql = sSql + "        WHERE  ( BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO )  "
        ' The (+) outer join keeps bills whose PT_NO has no PATIENT row; their PATIENT columns are
        ' NULL, so PTC_PTTYPE comes out as 'NO'.
        sSql = sSql + "               AND BILLMAST.PT_NO = PATIENT.PT_NO(+)  "
        sSql = sSql + "               AND BILLDETL.PD_CODE=PRODESCRIPTION.PD_CODE "
        sSql = sSql + "               AND PRODESCRIPTION.PG_CODE=PROGROUP.PG_CODE "
        sSql = sSql + "               AND PRODESCRIPTION.PDC_REPTYPE<>'O' "
        sSql = sSql + "               AND PROGROUP.PGC_RESULT='L' "
        sSql = sSql + "               AND BILLDETL.BMC_SCOLL = 'N'  "
        ' IP_NO IS NULL is what separates this branch from the second. The REFHOSP outer join
        ' keeps bills that have no RH_CODE.
        sSql = sSql + "               AND BILLMAST.IP_NO IS NULL AND BILLMAST.RH_CODE = REFHOSP.RH_CODE(+)  "
        ' The detail line must come from the LABOUTLET stored for MhCode in MULTIHOSPITAL. If
        ' MhCode has no row there, the subquery is NULL and nothing matches.
        sSql = sSql + "               AND ( BILLDETL.ORIGINAL_OUCODE = (SELECT MULTIHOSPITAL.LABOUTLET  "
        sSql = sSql + "                                                 FROM   MULTIHOSPITAL  "
        sSql = sSql + "                                                 WHERE  "
        sSql = sSql + "                     MULTIHOSPITAL.MH_CODE = '" & MhCode.Replace("'", "''") & "') )  "
        sSql = sSql + "               AND Nvl (BILLDETL.PKC_STATUS, 'Y') = 'Y'  "
        sSql = sSql + "               AND Nvl (BILLMAST.BMC_CANCEL, 'N') = 'N'  "
        ' Keeps lines where net minus refund is still positive, or where net is zero. For example,
        ' net 100 with refund 100 gives 0 and is dropped, while a net-0 line is kept.
        sSql = sSql + "              AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR (NVL(BILLDETL.BMN_NETAMT,0)=0)) "
        sSql = sSql + "               AND (BILLMAST.BMD_DATE) >= (  "
        ' The from-date starts at 00:00:00 and the to-date ends at 23:59:59, so passing the same
        ' day for both covers the whole of that day.
        sSql = sSql + "                   TO_DATE('" & objCommon.GetDateString(dFrmDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') )  "
        sSql = sSql + "               AND (BILLMAST.BMD_DATE) <= (  "
        sSql = sSql + "                   TO_DATE('" & objCommon.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') )  "

        ' PG_CODES applies only when no pickup value is given; a pickup value replaces the group
        ' filter with the BDC_PICKUPBY test below.
        If sPickUpBy.Trim().Length = 0 Then
          sSql = sSql + " and  PRODESCRIPTION.PG_CODE in (" & PG_CODES & ") "
        End If
        If PatientNo.Trim.Length <> 0 Then
          ' A patient number is matched only when its trimmed length is exactly 10; a non-blank
          ' number of any other length adds no filter at all.
          If PatientNo.Trim.Length = 10 Then
            sSql = sSql + "                 AND  BILLMAST.PT_NO='" & PatientNo.Trim.Replace("'", "''") & "'  "
          End If
        End If
        If BmNo.Trim.Length <> 0 Then
          ' Quotes are doubled before each value goes into a literal, so a quote inside the value
          ' stays inside the SQL string.
          sSql = sSql + "                AND   BILLMAST.BM_NO='" & BmNo.Trim.Replace("'", "''") & "'  "
        End If
        If (PatientName.Trim.Length > 0) Then
          ' Both sides are upper-cased and wrapped in %, giving a case-insensitive substring
          ' match.
          sSql = sSql + "  AND UPPER(BILLMAST.PTC_NAME) LIKE '%" & PatientName.ToUpper.Replace("'", "''") & "%'"
        End If
        If (ServiceNo.Trim.Length > 0) Then
          sSql = sSql + "  AND UPPER(PATIENT.PTC_SERVNO) LIKE '%" & ServiceNo.ToUpper.Replace("'", "''") & "%'"
        End If
        If (mobileno.Trim.Length > 0) Then
          ' The bill's own mobile number is used when present, and the patient's number otherwise.
          sSql = sSql + "  AND NVL(UPPER(billmast.BMC_MOBILENO),UPPER(PATIENT.PTC_MOBILE)) LIKE '%" & mobileno.ToUpper.Replace("'", "''") & "%'"
        End If
        If sPickUpBy.Trim.Length > 0 Then
          ' A NULL BDC_PICKUPBY counts as 'L', so sPickUpBy "L" also returns lines with no pickup
          ' value.
          sSql = sSql + "  AND Nvl(BILLDETL.BDC_PICKUPBY, 'L') ='" & sPickUpBy.Replace("'", "''") & "' "
        End If
        If sRhCode.Trim.Length > 0 Then
          sSql = sSql + "  AND BILLMAST.RH_CODE ='" & sRhCode.Replace("'", "''") & "' "
        End If
      End If
      ' UNION ALL is written only for "A", so the text gets the keyword exactly when both branches
      ' follow.
      If ipop = "A" Then
        sSql = sSql + "        UNION ALL  "
      End If
      ' This branch returns the real NS_CODE, station description and bed number, and marks OPIP
      ' as 'I'.
      If ipop <> "O" Then
        sSql = sSql + "        SELECT  BILLMAST.OU_CODE,PATIENT.PTC_SERVNO PTC_SERVNO,  "
        sSql = sSql + "               (SELECT OUC_DESC  "
        sSql = sSql + "                FROM   OUTLET  "
        sSql = sSql + "                WHERE  OUTLET.OU_CODE = BILLMAST.OU_CODE)         OutletName,  "
        sSql = sSql + "               (SELECT BLCOUNTER.CNC_DESC  "
        sSql = sSql + "                FROM   BLCOUNTER  "
        sSql = sSql + "                WHERE  BLCOUNTER.CN_CODE = BILLMAST.CN_CODE)      Counter,  "
        sSql = sSql + "               BILLMAST.BM_NO                                     BillNo,  "
        sSql = sSql + "               BILLMAST.PT_NO                                     PtNo,  "
        sSql = sSql + "               BILLMAST.BMC_CACR,  "
        sSql = sSql + "               Decode (BILLMAST.BMC_CACR, 'C', 'Cash',  "
        sSql = sSql + "                                          'O', 'OP Credit',  "
        sSql = sSql + "                                          'M', 'Complimentary',  "
        sSql = sSql + "                                          'R', 'Credit',  "
        sSql = sSql + "                                          'I', 'Inpatient')       BillType,  "
        sSql = sSql + "               BILLMAST.BMD_DATE                                  BillDate,  "
        sSql = sSql + "               BILLMAST.CN_CODE,  "
        sSql = sSql + "               (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE)||BILLMAST.PTC_NAME                                  PtName,  "
        sSql = sSql + "               BILLMAST.BMC_COMPLETED,  "
        sSql = sSql + "               BILLMAST.RC_CODE,  "
        sSql = sSql + "               BILLMAST.BMC_SLNO                                  BillSlno,  "
        sSql = sSql + "               Nvl (PATIENT.PTC_PTTYPE, 'NO')                     PTC_PTTYPE,  "
        sSql = sSql + "               Nvl (BMC_PRIORITY, 'N')                            TSC_URGENT,  "
        sSql = sSql + "               BILLMAST.BMC_PTCODE,   "
        sSql = sSql + "               (SELECT Count (*)  "
        sSql = sSql + "                FROM   PAT_DIS_STATUS VL  "
        sSql = sSql + "                WHERE  VL.PT_NO = BILLMAST.PT_NO  "
        sSql = sSql + "                       AND PDC_DISTYPE = 'VL'  "
        sSql = sSql + "                       AND PDC_STATUS = 'Y')                      VL_DISEASES,  "
        sSql = sSql + "               (SELECT Count (*)  "
        sSql = sSql + "                FROM   PAT_DIS_STATUS CN  "
        sSql = sSql + "                WHERE  CN.PT_NO = BILLMAST.PT_NO  "
        sSql = sSql + "                       AND PDC_DISTYPE = 'CN'  "
        sSql = sSql + "                       AND PDC_STATUS = 'Y')                      CN_DISEASES,  "
        sSql = sSql + "               Nvl (BILLMAST.BMC_IPOP, 'O')                       BMC_IPOP,  "
        sSql = sSql + "               Nvl (BILLMAST.BMC_ER, 'N')                         BMC_ER,  "
        sSql = sSql + "               NURSTATION.NS_CODE,  "
        sSql = sSql + "               NURSTATION.NSC_DESC                                NURSTATIONS,  "
        sSql = sSql + "               'I'                                                OPIP,  "
        sSql = sSql + "               BED.BDC_NO bedno,REFHOSP.RH_CODE, REFHOSP.RHC_DESC  "
        sSql = sSql + "        FROM   BILLDETL,  "
        sSql = sSql + "               BILLMAST,  "
        sSql = sSql + "               PATIENT,  "
        sSql = sSql + "               IPADMISS,  "
        sSql = sSql + "               BED,  "
        sSql = sSql + "               NURSTATION,  "
        sSql = sSql + "               PRODESCRIPTION, "
        sSql = sSql + "               PROGROUP,REFHOSP "
        sSql = sSql + "        WHERE  ( BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO )  "
        sSql = sSql + "               AND BILLMAST.PT_NO = PATIENT.PT_NO(+)  "
        ' A bill reaches this branch only through an admission whose patient, bed and nursing
        ' station all resolve.
        sSql = sSql + "               AND BILLMAST.IP_NO = IPADMISS.IP_NO(+)  "
        sSql = sSql + "               AND IPADMISS.PT_NO = PATIENT.PT_NO  "
        sSql = sSql + "               AND IPADMISS.BD_CODE = BED.BD_CODE  "
        sSql = sSql + "               AND BED.NS_CODE = NURSTATION.NS_CODE  "
        sSql = sSql + "               AND BILLDETL.PD_CODE=PRODESCRIPTION.PD_CODE "
        sSql = sSql + "               AND PRODESCRIPTION.PG_CODE=PROGROUP.PG_CODE "
        sSql = sSql + "               AND PRODESCRIPTION.PDC_REPTYPE<>'O' AND BILLMAST.RH_CODE = REFHOSP.RH_CODE(+) "
        sSql = sSql + "               AND PROGROUP.PGC_RESULT='L' "
        sSql = sSql + "               AND BILLDETL.BMC_SCOLL = 'N'  "
        sSql = sSql + "               AND ( BILLDETL.ORIGINAL_OUCODE = (SELECT MULTIHOSPITAL.LABOUTLET  "
        sSql = sSql + "                                                 FROM   MULTIHOSPITAL  "
        sSql = sSql + "                                                 WHERE  "
        sSql = sSql + "                     MULTIHOSPITAL.MH_CODE = '" & MhCode.Replace("'", "''") & "') )  "
        sSql = sSql + "               AND Nvl (BILLDETL.PKC_STATUS, 'Y') = 'Y'  "
        sSql = sSql + "               AND Nvl (BILLMAST.BMC_CANCEL, 'N') = 'N'  "
        sSql = sSql + "               AND (((NVL(BILLDETL.BMN_NETAMT,0) - NVL(BILLDETL.BDN_REFUNDAMT,0)) > 0) OR (NVL(BILLDETL.BMN_NETAMT,0)=0))  "
        ' Besides the outlet test, the nursing station itself must belong to MhCode.
        sSql = sSql + "               AND NURSTATION.NSC_MHCODE = '" & MhCode.Replace("'", "''") & "'  "
        sSql = sSql + "               AND (BILLMAST.BMD_DATE) >= (  "
        sSql = sSql + "                   TO_DATE('" & objCommon.GetDateString(dFrmDate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') )  "
        sSql = sSql + "               AND (BILLMAST.BMD_DATE) <= (  "
        sSql = sSql + "                   TO_DATE('" & objCommon.GetDateString(dToDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss'))  "
        If sPickUpBy.Trim().Length = 0 Then
          sSql = sSql + " and PRODESCRIPTION.PG_CODE in (" & PG_CODES & ") "
        End If
        If PatientNo.Trim.Length <> 0 Then
          If PatientNo.Trim.Length = 10 Then
            sSql = sSql + "                  AND BILLMAST.PT_NO='" & PatientNo.Trim.Replace("'", "''") & "'  "
          End If
        End If
        If BmNo.Trim.Length <> 0 Then
          sSql = sSql + "                AND   BILLMAST.BM_NO='" & BmNo.Trim.Replace("'", "''") & "'  "
        End If
        ' Each comma-separated code is trimmed of spaces and single quotes and bound as its own
        ' parameter. For example, "'N1', N2" gives IN(?,?) with N1 and N2.
        If (NS_CODES.Trim.Length > 0) Then
          Dim sNsPlaceholders As String = ""
          For Each sNsCode As String In NS_CODES.Split(","c)
            Dim sCode As String = sNsCode.Trim().Trim("'"c).Trim()
            If sCode.Length > 0 Then
              If sNsPlaceholders.Length > 0 Then
                sNsPlaceholders = sNsPlaceholders & ","
              End If
              sNsPlaceholders = sNsPlaceholders & "?"
              ' OleDb binds "?" by position, so parameters must be added in the order their
              ' placeholders appear in the text. These are the only ones, so any parameter added
              ' elsewhere must keep that order.
              MyCommand.Parameters.AddWithValue("?", sCode)
            End If
          Next
          ' When every piece is empty, as with ",,", one "?" bound to "" keeps the IN list valid
          ' SQL.
          If sNsPlaceholders.Length = 0 Then
            sNsPlaceholders = "?"
            MyCommand.Parameters.AddWithValue("?", "")
          End If
          sSql = sSql + " AND NURSTATION.NS_CODE IN(" & sNsPlaceholders & ") "
        End If
        If (PatientName.Trim.Length > 0) Then
          sSql = sSql + "  AND UPPER(BILLMAST.PTC_NAME) LIKE '%" & PatientName.ToUpper.Replace("'", "''") & "%'"
        End If
        If (ServiceNo.Trim.Length > 0) Then
          sSql = sSql + "  AND UPPER(PATIENT.PTC_SERVNO) LIKE '%" & ServiceNo.ToUpper.Replace("'", "''") & "%'"
        End If
        If (mobileno.Trim.Length > 0) Then
          sSql = sSql + "  AND NVL(UPPER(billmast.BMC_MOBILENO),UPPER(PATIENT.PTC_MOBILE)) LIKE '%" & mobileno.ToUpper.Replace("'", "''") & "%'"
        End If
        If sPickUpBy.Trim.Length > 0 Then
          sSql = sSql + "  AND Nvl(BILLDETL.BDC_PICKUPBY, 'L') ='" & sPickUpBy.Replace("'", "''") & "' "
        End If

        If sRhCode.Trim.Length > 0 Then
          sSql = sSql + "  AND BILLMAST.RH_CODE ='" & sRhCode.Replace("'", "''") & "' "
        End If
      End If

      ' The ORDER BY sorts the whole compound query by its BILLDATE alias. ROWNUM is applied
      ' outside it, so the 50 rows kept are the newest across both branches.
      sSql = sSql + "     ORDER BY BILLDATE DESC         )  "
      sSql = sSql + "       SAMPLETABLE WHERE ROWNUM<=50 "
      ' The outer sort is repeated because DISTINCT over SAMPLETABLE does not keep the inner
      ' order.
      sSql = sSql + "ORDER  BY SAMPLETABLE.BILLDATE DESC  "
      MyCommand.CommandText = sSql
      ' Load reads every row before Using closes the reader, so the returned table does not depend
      ' on the connection being disposed in Finally.
      Using dr As OleDbDataReader = MyCommand.ExecuteReader()
        oDTTodaysBillDetails.Load(dr)
      End Using
      dt = oDTTodaysBillDetails
      Return dt
    Catch ex As Exception
      ' The log entry records the class and method names, the exception message and the current
      ' request's raw URL.
      appSettings.SaveTextToFile("Method : " & _
        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _
        ex.Message & " Exception Path : " & _
        System.Web.HttpContext.Current.Request.RawUrl & " - " & _
        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      ' Callers receive Nothing instead of an exception and must check for it before using the
      ' table.
      Return Nothing
    Finally
      MyCommand.Dispose()
      MyConnection.Dispose()
    End Try
  End Function
#End Region

End Class
