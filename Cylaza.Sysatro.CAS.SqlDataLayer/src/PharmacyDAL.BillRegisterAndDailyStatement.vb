' Runs pharmacy report and settings queries against an Oracle database through OleDb and returns
' each result as a DataTable. Every method opens its own connection from the AppSettings
' connection string, builds one SQL text with the caller's values embedded as quoted literals, and
' loads the reader into a fresh table. The methods share no state and need no call order. Dates
' are formatted dd/MM/yyyy with the invariant culture and parsed back by TO_DATE with the same
' mask. On any exception the method logs the error with the current request URL and returns
' Nothing or the table as filled so far; the command and connection are disposed in every path.
Imports System.Data.OleDb
Partial Public Class PharmacyDAL

#Region " Reports "

    ''' <summary>
    ''' Lists cancelled transactions of four kinds in one result: advance refunds, advances, bills
    ''' and medicine returns. Each kind is a UNION ALL branch producing the same seven columns, and
    ''' the outer select gives them display names such as Bill# and User. The first three branches
    ''' filter by oucode, the medicine-return branch by phcounter. Returns Nothing if the query or
    ''' logging setup fails.
    ''' </summary>
    Public Function GetCancelledBill(ByVal oucode As String, ByVal frmVal As Date, ByVal toVal As Date, ByVal phcounter As String) As DataTable
        Dim myConnection As New OleDb.OleDbConnection
        Dim myCommand As New OleDb.OleDbCommand
        Dim objCls_AppSettings As New AppSettings
        Dim ldt As New DataTable
        Try
            ' AppSettings supplies both the connection string here and the error logger used in
            ' the Catch block.
            myConnection.ConnectionString = objCls_AppSettings.GetConnectionString ()
            myConnection.Open ()
            myCommand.Connection = myConnection

            ' Quote characters in oucode and phcounter are doubled by Replace so each value stays
            ' inside its SQL literal. Every date is written with the invariant culture so the
            ' slashes and digits match the dd/mm/yyyy TO_DATE mask whatever the server's culture
            ' is. DECODE returns null for codes it does not list, so a refund or advance with a
            ' type other than 'C' shows an empty Type. A null date shows as '00/00/0000'. The bill
            ' and return branches filter on the entry date but display the cancel date
            ' (bmd_candate, mrd_candate). Advances count as cancelled when ARC_CANCEL is 'C'; the
            ' other three branches test for 'Y'. The final ORDER BY Head sorts the branches
            ' alphabetically: Advance, Advance Refund, Billing, Medicine Return.
            Dim strSQL As String = "  select (Head)""Head"", (Bill)""Bill#"",(Patient#)""Patient#"",(Typ)""Type"",(Dat)""Date"",(Amount) ""Amount"",(Us)""User""  from( " & _
        " " & _
       "SELECT 'Advance Refund' Head, " & _
       " refundadvance.RF_NO Bill, " & _
       "       PHADVANCEENTRY.pt_NO Patient#,   " & _
        "       DECODE( refundadvance.RFC_CACR,'C','Cash') Typ ,             " & _
        "         nvl(to_char(refundadvance.rfD_DATE, 'dd/MM/yyyy'),'00/00/0000')  Dat, " & _
        "       refundadvance.RFN_AMT Amount, " & _
        "       users.usc_name Us            " & _
        "    FROM  refundadvance ,PHADVANCEENTRY,users  " & _
       "  where  ( refundadvance.OU_CODE =  '" & Replace(oucode, "'", "''") & "' ) and   " & _
        "          (trim(refundadvance.RFD_DATE)>= TO_DATE  ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')) and   " & _
        "         (trim(refundadvance.RFD_DATE) <=TO_DATE ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ) and   " & _
        "         refundadvance.RFC_CANCEL='Y' and " & _
        "         PHADVANCEENTRY.AR_SLNO= refundadvance.AR_SLNO and " & _
        "        users.us_code=refundadvance.us_code   " & _
        "      union all     " & _
       "         SELECT 'Advance' Head, " & _
       "          PHADVANCEENTRY.AR_NO Bill , " & _
        "          PHADVANCEENTRY.pt_NO Patient#,   " & _
        "          DECODE(PHADVANCEENTRY.ARC_TYPE,'C','Cash') Typ,             " & _
        "            nvl(to_char(PHADVANCEENTRY.ARD_DATE, 'dd/MM/yyyy'),'00/00/0000') Dat, " & _
        "            PHADVANCEENTRY.ARN_AMOUNT Amount, " & _
        "          users.usc_name Us         " & _
        "    FROM  PHADVANCEENTRY ,users  " & _
      "  where  ( PHADVANCEENTRY.OU_CODE =  '" & Replace(oucode, "'", "''") & "' ) and   " & _
        "         (trim( PHADVANCEENTRY.ARD_DATE)>= TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')) and   " & _
        "         (trim( PHADVANCEENTRY.ARD_DATE)  <=TO_DATE ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')) and   " & _
        "         PHADVANCEENTRY.ARC_CANCEL='C' and " & _
        "            users.us_code=PHADVANCEENTRY.us_code " & _
        "        union all                                  " & _
         "       SELECT 'Billing'  Head,  " & _
         "       PBILLMAST.BM_NO Bill,   " & _
         "       PBILLMAST.pt_NO Patient#,   " & _
         "       decode  (PBILLMAST.BMC_CACR,'C','Cash','R','Credit','M','Complimentary','I','InPatient','O','OP-Credit') Typ,             " & _
         "         nvl(to_char(PBILLMAST.bmd_candate, 'dd/MM/yyyy'),'00/00/0000') Dat, " & _
         "            PBILLMAST.BMN_NETAMT Amount, " & _
         "            users.usc_name Us " & _
         "    FROM PBILLMAST ,users  " & _
     "  where  ( PBILLMAST.ou_CODE =  '" & Replace(oucode, "'", "''") & "' ) AND   " & _
         "         ( trim(PBILLMAST.bmd_date) >= TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')) and   " & _
         "         ( trim(PBILLMAST.bmd_date )<=TO_DATE ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')) and   " & _
         "         (PBILLMAST.BMC_PATIENT = 'N' OR   " & _
         "         PBILLMAST.BMC_PATIENT = 'N')  and " & _
         "            PBILLMAST.bmc_cancel='Y' and " & _
         "            users.us_code=pbillmast.us_code    " & _
         "      union all " & _
         "             SELECT 'Medicine Return' Head, " & _
         "              MRETMAST.MR_NO Bill,  " & _
         "              mretmast.pt_no Patient#, " & _
         "               decode  (MRETMAST.MRC_CACR,'C','Cash','R','Credit','M','Complimentary','I','InPatient','O','OP-Credit')  Typ,     " & _
         "                      nvl(to_char(MRETMAST.mrd_candate, 'dd/MM/yyyy'),'00/00/0000') Dat,   " & _
         "                          MRETMAST.MRN_NETAMT Amount,          " & _
         "             users.usc_name Us    " & _
         "    FROM MRETMAST,users " & _
         "   WHERE ( MRETMAST.PC_CNTRCODE =  '" & Replace(phcounter, "'", "''") & "') AND   " & _
         "         ( trim(MRETMAST.MRD_DATE) >= TO_DATE  ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy')) and   " & _
         "         ( trim(MRETMAST.MRD_DATE)  <=TO_DATE ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')) and   " & _
         "         (MRETMAST.MRC_PATIENT = 'N' OR   " & _
         "         MRETMAST.MRC_PATIENT = 'N')  and " & _
         "              MRETMAST.MRC_CANCEL  ='Y' and " & _
         "            users.us_code=mretmast.us_code             " & _
         "             ) " & _
       "     order by Head "
            myCommand.CommandText = strSQL

            ' The Using block closes the reader as soon as Load has copied the rows, before the
            ' connection is disposed in Finally.
            Using dr As OleDbDataReader = myCommand.ExecuteReader
                ldt.Load (dr)
            End Using
            Return ldt
        Catch ex As Exception
            ' The log entry carries the declaring type, the method name, the exception message and
            ' the raw URL of the current HTTP request. Reading that URL goes through
            ' HttpContext.Current, so this line expects to run inside a web request.
            objCls_AppSettings.SaveTextToFile ("Method : " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod ().Name & " , Exception: " & ex.Message () & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl () & " - " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (failure) apart from an empty table (no cancelled rows in
            ' range).
            Return Nothing
        Finally
            ' Finally runs after both Return statements, so the command and connection are
            ' released on success and on failure.
            myCommand.Dispose ()
            myConnection.Dispose ()
        End Try
    End Function


    ''' <summary>
    ''' Builds a line-item register of non-cancelled bills for one organisational unit, with one row
    ''' per bill detail line. Bill-level values such as BMN_DISAMT and BMN_NETAMT repeat on every
    ''' line of the same bill, so totals must be taken once per bmc_slno. The joins to DOCTOR,
    ''' SALUTATION and MEDDESC are inner joins, so a bill whose doctor, salutation or item code has
    ''' no matching row is left out.
    ''' </summary>
    Public Function GetBillRegister(ByVal frmVal As Date, ByVal toVal As Date, ByVal oucode As String, Optional ByVal sItCode As String = "") As DataTable
        Dim myConnection As New OleDb.OleDbConnection
        Dim myCommand As New OleDb.OleDbCommand
        Dim objCls_AppSettings As New AppSettings
        Dim ldt As New DataTable
        Try
            myConnection.ConnectionString = objCls_AppSettings.GetConnectionString ()
            myConnection.Open ()
            myCommand.Connection = myConnection

            ' The patient name strips dots from the salutation alias, adds '. ' and applies
            ' InitCap. For example, alias 'MR.' and name 'JOHN DOE' become 'Mr. John Doe'. A
            ' missing patient number shows as ten zeros. trunc drops the time of day, so every
            ' bill on the toVal day is included. Each fragment ends in a space so the concatenated
            ' pieces do not run together.
            Dim strSQL As String = "  SELECT PBILLMAST.BM_NO,    " & _
        "        PBILLMAST.BMD_DATE BMD_DATE,    " & _
        "        nvl( PBILLMAST.PT_NO,'0000000000')PT_NO,  " & _
        "         InitCap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || PBILLMAST.HOC_PTNAME) AS HOC_PTNAME , " & _
        "         DOCTOR.DOC_ALIAS,  NVL(DOCTOR.DOC_NAME,'')DOC_NAME,    " & _
        "       decode(PBILLMAST.BMC_CACR,'C','Cash','R','Credit','M','Complimentary','I','InPatient','O','OP-Credit' ) Typ , " & _
        "         MEDDESC.ITC_DESC,    " & _
        "         PBILLDETL.ITC_BATCHNO,    " & _
        "         to_char( PBILLDETL.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE,   " & _
        "         PBILLDETL.BDN_QTY,    " & _
        "         PBILLDETL.BDN_LOOSE,    " & _
        "         NVL(PBILLDETL.ITN_MRP,0) ITN_MRP,    " & _
        "         NVL(PBILLDETL.BDN_AMOUNT,0) BDN_AMOUNT,    " & _
        "         nvl(PBILLMAST.BMN_DISAMT,0)  BMN_DISAMT , " & _
         "            pbillmast.bmn_netamt, " & _
      "            pbillmast.bmc_slno  " & _
        "    FROM DOCTOR,  SALUTATION , " & _
        "         PBILLDETL,    " & _
        "         PBILLMAST,    " & _
        "         MEDDESC   " & _
        "   WHERE ( PBILLMAST.BMC_SLNO = PBILLDETL.BMC_SLNO ) and  (PBILLMAST.SA_CODE=SALUTATION.SA_CODE) and   " & _
        "         ( PBILLMAST.DO_CODE = DOCTOR.DO_CODE ) and   " & _
        "         ( MEDDESC.IT_CODE = PBILLDETL.IT_CODE ) and   " & _
       "         ( trunc(PBILLMAST.BMD_DATE) >= TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy')   AND " & _
       "          trunc(PBILLMAST.BMD_DATE) <= TO_DATE  ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy'))     AND " & _
       "            ( PBILLMAST.BMC_CANCEL = 'N') and " & _
        "            PBILLMAST.ou_code='" & Replace(oucode, "'", "''") & "' "

            ' A blank or all-space item code adds no filter and lists every item. If a caller
            ' passes Nothing, Trim throws, and the Catch block returns Nothing.
            If sItCode.Trim <> "" Then
                strSQL += "         AND   PBILLDETL.IT_CODE='" & Replace(sItCode, "'", "''") & "' "
            End If

            ' ORDER BY is appended last so it follows the optional item condition. Rows come out
            ' by bill date and then by bill number.
            strSQL += "ORDER BY PBILLMAST.BMD_DATE ASC,    " & _
         "         PBILLMAST.BM_NO ASC    "

            myCommand.CommandText = strSQL

            Using dr As OleDbDataReader = myCommand.ExecuteReader
                ldt.Load (dr)
            End Using
            Return ldt
        Catch ex As Exception
            objCls_AppSettings.SaveTextToFile ("Method : " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod ().Name & " , Exception: " & ex.Message () & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl () & " - " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose ()
            myConnection.Dispose ()
        End Try
    End Function


    ''' <summary>
    ''' Produces a daily statement of bills and medicine returns for one counter (phcounter) and one
    ''' organisational unit (phcode). Cancelled entries stay in the list with Status 'Cancelled',
    ''' but their Amount, Discount, NetAmount and Advance are forced to 0 so column totals count
    ''' only live entries. Status is null for entries that are not cancelled. Medicine returns
    ''' always report Advance as 0.
    ''' </summary>
    Public Function getdailystatementdetailed(ByVal frmVal As Date, ByVal toVal As Date, ByVal phcounter As String, ByVal phcode As String) As DataTable
        Dim myConnection As New OleDb.OleDbConnection
        Dim myCommand As New OleDb.OleDbCommand
        Dim objCls_AppSettings As New AppSettings
        Dim ldt As New DataTable
        Try
            myConnection.ConnectionString = objCls_AppSettings.GetConnectionString ()
            myConnection.Open ()
            myCommand.Connection = myConnection

            ' The from bound gets 00:00:00 and the to bound 23:59:59 appended, so both end days
            ' are covered in full even though BMD_DATE and MRD_DATE carry a time. The (+) marks
            ' are Oracle outer joins: a row with no matching user or salutation is still returned,
            ' with a null user name and a name that starts with a space. Dat is text in dd/MM/yyyy
            ' form, so ORDER BY converts it back with TO_DATE. Sorting the text directly would put
            ' day 02 of month 2 before day 10 of month 1. Within one day, bills and returns are
            ' ordered by number in descending order.
            Dim strSQL As String = "  select ( Head )""Type"",( Dat)""Date"",Bill#""Bill#"",Patient#""Patient"",PatientName""Patient Name"",Typ""Types"",Amount""Amount"",Discount""Discount"",NetAmount""Net Amount"",Us""User"",Advance""Advance"",Status from " & _
                        "    (    SELECT 'Billing' Head, " & _
                        " PBILLMAST.BM_NO  Bill#, " & _
                        "       PBILLMAST.PT_NO Patient#, " & _
                        "      (SALUTATION.SAC_ALIAS || ' '|| PBILLMAST.HOC_PTNAME)  PatientName, " & _
                        "       DECODE (PBILLMAST.BMC_CACR,  'C', 'Cash',  'R', 'Credit','I','InPatient','M','Complimentary','O','OP-Credit') Typ, " & _
                        "         DECODE (PBILLMAST.BMC_CANCEL, 'Y', 'Cancelled') Status, " & _
                        "          CASE WHEN nvl(PBILLMAST.BMC_CANCEL,'N')='Y' THEN 0 " & _
                        "         ELSE " & _
                        "         nvl (PBILLMAST.BMN_GRAMT,0)  " & _
                        "          END " & _
                        "        Amount, " & _
                        "          CASE WHEN nvl(PBILLMAST.BMC_CANCEL,'N')='Y' THEN 0 " & _
                        "         ELSE " & _
                        "         nvl (PBILLMAST.BMN_DISAMT,0)  " & _
                        "          END " & _
                        "           Discount, " & _
                        "              CASE WHEN nvl(PBILLMAST.BMC_CANCEL,'N')='Y' THEN 0 " & _
                        "         ELSE " & _
                        "         nvl (PBILLMAST.BMN_NETAMT,0)  " & _
                        "          END " & _
                        "          NetAmount, " & _
                        "        to_char(PBILLMAST.BMD_DATE,'dd/MM/yyyy') Dat, " & _
                        "       USERS.USC_NAME Us, " & _
                        "          CASE WHEN nvl(PBILLMAST.BMC_CANCEL,'N')='Y' THEN 0 " & _
                        "         ELSE " & _
                        "         nvl (PBILLMAST.BMN_ADVAMOUNT,0)  " & _
                        "          END " & _
                        "           Advance " & _
                        "  FROM PBILLMAST, SALUTATION, USERS " & _
                        " WHERE " & _
                                " PBILLMAST.BMD_DATE           >= (TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')) " & _
                                " AND PBILLMAST.BMD_DATE          <= (TO_DATE ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) " & _
                         "       AND (USERS.US_CODE(+) = PBILLMAST.US_CODE) " & _
                          "       AND (PBILLMAST.PC_CNTRCODE   =  '" & Replace(phcounter, "'", "''") & "' )  " & _
                            "       AND (PBILLMAST.OU_CODE   =  '" & Replace(phcode, "'", "''") & "' )  " & _
                         "       AND (SALUTATION.SA_CODE(+) = PBILLMAST.SA_CODE) " & _
          "       AND (PBILLMAST.BMC_PATIENT = 'N' OR PBILLMAST.BMC_PATIENT = 'N')  " & _
          "    union all      " & _
          "         SELECT 'Medicine Return' Head, " & _
          "          MRETMAST.MR_NO  Bill#, " & _
          "                   MRETMAST.PT_NO Patient#,     " & _
          "  (SALUTATION.SAC_ALIAS || ' '|| MRETMAST.HOC_PTNAME) PatientName,          " & _
          "         DECODE (MRETMAST.MRC_CACR ,  'C', 'Cash',  'R', 'Credit','I','InPatient','M','Complimentary','O','OP-Credit') Typ,    " & _
          "    DECODE (MRETMAST.MRC_CANCEL, 'Y', 'Cancelled') Status,  " & _
          "            CASE WHEN nvl(MRETMAST.MRC_CANCEL,'N')='Y' THEN 0 " & _
          "         ELSE " & _
          "         nvl (MRETMAST.MRN_GRAMT,0)  " & _
          "          END " & _
          "         Amount,       " & _
          "            CASE WHEN nvl(MRETMAST.MRC_CANCEL,'N')='Y' THEN 0 " & _
          "         ELSE " & _
          "         nvl (MRETMAST.MRN_DISAMT,0)  " & _
          "          END      " & _
          "           Discount,  " & _
          "                CASE WHEN nvl(MRETMAST.MRC_CANCEL,'N')='Y' THEN 0 " & _
          "         ELSE " & _
          "         nvl (MRETMAST.MRN_NETAMT,0)  " & _
          "          END     " & _
          "           NetAmount,         " & _
          "             to_char(MRETMAST.MRD_DATE,'dd/MM/yyyy' ) Dat,    " & _
          "      USERS.USC_NAME Us, " & _
          "                           0  Advance         " & _
          "        FROM MRETMAST, SALUTATION, USERS " & _
          "        WHERE " & _
                                " MRETMAST.MRD_DATE           >= (TO_DATE ('" & frmVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')) " & _
                                " AND MRETMAST.MRD_DATE          <= (TO_DATE ('" & toVal.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) " & _
                              "    AND  ( MRETMAST.PC_CNTRCODE =  '" & Replace(phcounter, "'", "''") & "')  and  ( MRETMAST.OU_CODE =  '" & Replace(phcode, "'", "''") & "') and  " & _
                         "       (SALUTATION.SA_CODE(+) = MRETMAST.SA_CODE) and " & _
                         "       (USERS.US_CODE(+) = MRETMAST.US_CODE) and " & _
            "      ( MRETMAST.MRC_PATIENT = 'N' or       " & _
          "        ( MRETMAST.MRC_PATIENT = 'N') )   ) ORDER BY TO_DATE(Dat,'dd/MM/yyyy'),Bill# DESC "

            strSQL += "         "

            myCommand.CommandText = strSQL

            ' Load copies the rows and builds columns named by the outer select's quoted aliases,
            ' for example "Net Amount" and "Patient Name".
            Using dr As OleDb.OleDbDataReader = myCommand.ExecuteReader
                ldt.Load (dr)

            End Using

            Return ldt
        Catch ex As Exception
            objCls_AppSettings.SaveTextToFile ("Method : " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod ().Name & " , Exception: " & ex.Message () & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl () & " - " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose ()
            myConnection.Dispose ()
        End Try
    End Function


    ''' <summary>
    ''' Returns rounding settings in two steps. First it reads the counter's PCC_ROUNDALL flag for
    ''' the given counter and mhCode. Only when that flag is 'Y' does it load the rounding type and
    ''' rounding value from the pharmacy table. When the flag is not 'Y', the table comes back empty
    ''' and has no columns, which callers can test to mean that no rounding applies.
    ''' </summary>
    Public Function GetPharmacyRoudingDetails(ByVal counter As String, ByVal mhCode As String, ByVal phCode As String) As DataTable
        Dim objCls_AppSettings As New AppSettings
        Dim myCommand As New OleDb.OleDbCommand
        Dim myConnection As New OleDb.OleDbConnection
        Dim ldt As New DataTable
        Dim strSQL As String = ""
        Try
            myConnection.ConnectionString = objCls_AppSettings.GetConnectionString ()
            myConnection.Open ()
            myCommand.Connection = myConnection

            Dim res As Object

            strSQL = "select NVL(PCC_ROUNDALL,'N')PCC_ROUNDALL from phcounter where pc_cntrcode='" & Replace(counter, "'", "''") & "' and PCC_MHCODE='" & Replace(mhCode, "'", "''") & "' "
            myCommand.CommandText = strSQL
            ' ExecuteScalar yields Nothing when no counter row matches. Nothing does not equal "Y"
            ' in the comparison below, so a missing counter is handled like 'N'. NVL ensures a
            ' null flag arrives as 'N' rather than DBNull.
            res = myCommand.ExecuteScalar

            If res = "Y" Then
                ' Defaults apply when a column is null: rounding type 'N' and rounding value 100.
                ' A pharmacy row with a null PHC_STATUS counts as active.
                strSQL = " Select nvl(PHC_RNDTYPE,'N')PHC_RNDTYPE, NVL(PHN_ROUND,100) PHN_ROUND "
                strSQL += "  from pharmacy where nvl(PHC_STATUS,'Y')='Y' "
                ' A null ou_code becomes a single space, so it matches only when phCode is itself
                ' one space.
                strSQL += " AND nvl(ou_code,' ') = '" & Replace(phCode, "'", "''") & "'"
                ' Wrapping PRC_MHCODE in NVL with mhCode as the default lets pharmacy rows with no
                ' mhCode match any mhCode, along with rows set to this exact value.
                strSQL += " AND nvl(PRC_MHCODE,'" & Replace(mhCode, "'", "''") & "') = '" & Replace(mhCode, "'", "''") & "' "
                myCommand.CommandText = strSQL

                Using dr As OleDb.OleDbDataReader = myCommand.ExecuteReader
                    ldt.Load (dr)
                End Using
            End If

            ' Closing here is followed by Dispose in Finally; on an exception, Finally alone
            ' releases the connection.
            myConnection.Close ()
            Return ldt
        Catch ex As Exception
            objCls_AppSettings.SaveTextToFile ("Method : " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod ().Name & " , Exception: " & ex.Message () & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl () & " - " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose ()
            myConnection.Dispose ()
        End Try
    End Function


    ''' <summary>
    ''' Reads the prescription-related parameters for one organisational unit from phaparam,
    ''' normally one row. The selected expressions have no aliases, so the DataTable column names
    ''' come from the expression text the provider reports. Reading the columns by position (0 to 6)
    ''' is the stable way to use them. Defaults are 'N', 0, 0, no default for the port, 'Y', 'N' and
    ''' 5, in that order. No matching row gives an empty table.
    ''' </summary>
    Public Function GetphparamData(ByVal phcode As String) As DataTable
        Dim objCls_AppSettings As New AppSettings
        Dim strSQL As String = ""
        Dim myCommand As New OleDb.OleDbCommand
        Dim myConnection As New OleDb.OleDbConnection
        Dim ldt As New DataTable
        Try
            myConnection.ConnectionString = objCls_AppSettings.GetConnectionString ()
            myConnection.Open ()
            myCommand.Connection = myConnection

            strSQL = " SELECT NVL (AUTO_PRESCRIPTION, 'N'), " & _
                "       NVL (PRESCRIPTION_FW, 0), " & _
                "       NVL (PRESCRIPTION_BW, 0), " & _
                "       PRESCRIPTION_PORT, " & _
                        "       NVL (AUTOREFRESH_PENREQ, 'Y'), " & _
                "       NVL (psc_reqselection, 'N'), " & _
                "       NVL (phn_penderxdays, 5) " & _
                "  FROM phaparam " & _
                " WHERE ou_code = '" & Replace(phcode, "'", "''") & "' "
            myCommand.CommandText = strSQL

            Using dr As OleDb.OleDbDataReader = myCommand.ExecuteReader
                ldt.Load (dr)

            End Using


            Return ldt

        Catch ex As Exception
            objCls_AppSettings.SaveTextToFile ("Method : " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod ().Name & " , Exception: " & ex.Message () & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl () & " - " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name, ex, "", "")
            ' This method returns the table rather than Nothing on failure, so callers always
            ' receive a non-null table, which may be empty or partly loaded.
            Return ldt
        Finally
            myCommand.Dispose ()
            myConnection.Dispose ()
        End Try
    End Function

    ''' <summary>
    ''' Returns the PHD_WDATE column of the pharmacy row whose ph_code matches. If no row matches,
    ''' the table has the column but no rows.
    ''' </summary>
    Public Function GetphDate(ByVal phcode As String) As DataTable
        Dim objCls_AppSettings As New AppSettings
        Dim strSQL As String = ""
        Dim myCommand As New OleDb.OleDbCommand
        Dim myConnection As New OleDb.OleDbConnection
        Dim ldt As New DataTable
        Try
            myConnection.ConnectionString = objCls_AppSettings.GetConnectionString ()
            myConnection.Open ()
            myCommand.Connection = myConnection

            strSQL = " select pharmacy.PHD_WDATE from pharmacy where ph_code ='" & Replace(phcode, "'", "''") & "' "
            myCommand.CommandText = strSQL

            Using dr As OleDb.OleDbDataReader = myCommand.ExecuteReader
                ldt.Load (dr)

            End Using


            Return ldt

        Catch ex As Exception
            objCls_AppSettings.SaveTextToFile ("Method : " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod ().Name & " , Exception: " & ex.Message () & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl () & " - " & System.Reflection.MethodBase.GetCurrentMethod ().DeclaringType.Name, ex, "", "")
            ' As in GetphparamData, a failure returns the possibly empty table instead of Nothing.
            Return ldt
        Finally
            myCommand.Dispose ()
            myConnection.Dispose ()
        End Try
    End Function
#End Region

End Class
